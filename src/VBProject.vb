Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports VBLibrary

''' <summary>
''' In the debugger each instance shows as its Name followed by its Kind in brackets, for example
''' "Calc [ActiveXDll]".
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Name} [{Kind}]")>
Public Class VBProject

    ''' <summary>
    ''' COM identity of one class found in a binary-compatible executable: ClassID comes from the
    ''' class's Guid attribute, InterfaceID from its matching interface and EventsID from its source
    ''' events interface; fields stay empty when no such GUID is found.
    ''' </summary>
    Public Class ComClassInfo
        Public ClassID As String = String.Empty
        Public EventsID As String = String.Empty
        Public InterfaceID As String = String.Empty
    End Class

    ''' <summary>
    ''' A raw reference read from a Reference= or Object= project line before it is resolved;
    ''' IsControl marks Object= lines, whose Name is filled in later by ResolveReferences.
    ''' </summary>
    Private Class Reference
        Public FileName As String
        Public Guid As String
        Public IsControl As Boolean
        Public Lcid As String
        Public Name As String
        Public Version As String
    End Class

    ''' <summary>
    ''' Used both as the name of the generated trace module item and as the base name of its .bas
    ''' file; RemoveTraceCode finds the module again by comparing item names with this exact text.
    ''' </summary>
    Private Const MODULE_NAME As String = "VBMigrationTool_AppTrace"
    ''' <summary>
    ''' The main output of the .res conversion, written in the current directory; localized outputs
    ''' share the _temp prefix so that TEMP_RESX_PATTERN matches and deletes all of them together.
    ''' </summary>
    Private Const TEMP_RESX_FILE As String = "_temp.resx"
    Private Const TEMP_RESX_PATTERN As String = "_temp*.resx"
    ''' <summary>
    ''' GUID of the trace library reference; InsertTraceCode treats the project text as already
    ''' instrumented when it already contains this text.
    ''' </summary>
    Private Const TRACE_GUID As String = "71575411-6C1C-43A2-B100-AD1A8097AF2C"

    ''' <summary>
    ''' Filled by AnalyzeCompatibleExecutable and keyed by class name; a single entry is enough to
    ''' make MustPreserveCompatibility return true and to turn on COM interop in the generated
    ''' project file.
    ''' </summary>
    Public ReadOnly ComClassInfos As New StringDictionary(Of VBProject.ComClassInfo)
    Public ReadOnly DataEnvironmentInstances As New StringDictionary(Of VBSymbol)
    Public ReadOnly DeclareSymbols As New VBSymbolCollection
    Public ReadOnly EventDelegates As New StringDictionary(Of VBSymbolCollection)
    Public ReadOnly FileName As String
    Public ReadOnly FilePath As String
    Public ReadOnly FixedLengthStringSizes As New List(Of String)
    Public ReadOnly FormInstances As New VBSymbolCollection
    Public ReadOnly GlobalClasses As New StringDictionary(Of VBSymbol)
    Public ReadOnly ImportedNamespaces As New StringDictionary(Of Boolean)
    ''' <summary>
    ''' True when the project file has the .mak extension; this switches Parse to the older line
    ''' grammar and makes AddProperty rename the older property names.
    ''' </summary>
    Public ReadOnly IsVisualBasic3 As Boolean
    Public ReadOnly PreparsedPragmas As New List(Of VBPragma)
    Public ReadOnly ProjectItems As New List(Of VBProjectItem)
    Public ReadOnly ProjectReferences As New List(Of VBProjectReference)
    Public ReadOnly PublicEnumItems As New VBSymbolCollection
    Public ReadOnly PublicTypes As New VBSymbolCollection
    Public ReadOnly ReferencedProjects As New List(Of String)
    ''' <summary>
    ''' Doubles as the visited set of EnsureDllIsReferenced: a type already present here is never
    ''' analyzed a second time, which also stops recursion through mutually dependent types.
    ''' </summary>
    Public ReadOnly ReferencedTypes As New Dictionary(Of Type, String)
    Public ReadOnly Solution As VBSolution
    Public ReadOnly SymbolWithWarnings As New Dictionary(Of VBSymbol, VB6WarningID)
    Public ApplicationDesignerFileText As String
    Public ApplicationMyappFileText As String
    Public AssemblyInfoFileText As String
    Public ExcludeMethodBody As Boolean
    Public FileText As String
    Public IsComPlusApplication As Boolean
    Public Kind As ProjectKind
    Public Name As String
    Public OutputPath As String
    Public ProjectFileText As String
    Public ResourcesDesignerFileText As String
    Public ResourcesResxFileText As String
    Public SettingsDesignerFileText As String
    Public SettingsSettingsFileText As String
    Public StartupMdiChild As String = String.Empty
    ''' <summary>
    ''' Raw value of the Startup property: a form name, "Sub Main" or "(None)"; UsesSubMain and
    ''' GetStartupObject interpret it.
    ''' </summary>
    Public StartupObject As String = String.Empty
    Public SubMainModule As String = String.Empty
    Public Symbol As VBSymbol
    Public VisualBasic6SupportFileText As String
    Private ReadOnly _additionalLinkedFiles As New StringDictionary(Of ProjectItemKind)
    Private ReadOnly _additionalSourceFiles As New StringDictionary(Of ProjectItemKind)
    ''' <summary>
    ''' Visited set of EnsureProjectIsReferenced; only the keys matter, so each type symbol is
    ''' checked at most once per project.
    ''' </summary>
    Private ReadOnly _checkedSymbols As New Dictionary(Of VBSymbol, Boolean)
    Private ReadOnly _dataFiles As New List(Of String)
    ''' <summary>
    ''' Designer files that are not data environments; they are not converted and only produce a
    ''' warning in GetGlobalWarnings.
    ''' </summary>
    Private ReadOnly _designers As New List(Of String)
    Private ReadOnly _explicitlyReferencedAssemblies As New List(Of Assembly)
    Private ReadOnly _forcedProjectReferences As New StringDictionary(Of String)
    ''' <summary>
    ''' Maps an output file name such as Resources.it.resx to the fixed .resx text produced by
    ''' GenerateResourcesResx.
    ''' </summary>
    Private ReadOnly _localizedResourceFiles As New StringDictionary(Of String)
    ''' <summary>
    ''' Control files that ResolveReferences could not match to a known library;
    ''' ResolveProjectReferences may still turn some of them into project references.
    ''' </summary>
    Private ReadOnly _objectReferences As New List(Of String)
    ''' <summary>
    ''' Keyed by the bare target file name, because ApplyPositionalPragmas looks entries up by
    ''' Path.GetFileName of each item.
    ''' </summary>
    Private ReadOnly _positionalPragmas As New StringDictionary(Of List(Of String))
    ''' <summary>
    ''' Name/value pairs from the project file; the first value read for a name wins.
    ''' </summary>
    Private ReadOnly _properties As New StringDictionary(Of String)
    ''' <summary>
    ''' Starts with the library assembly from the constructor and grows through AddAssemblyReference
    ''' and EnsureDllIsReferenced; GenerateProjectFile emits one reference per entry.
    ''' </summary>
    Private ReadOnly _referencedAssemblies As New List(Of Assembly)
    Private ReadOnly _references As New List(Of VBProject.Reference)
    ''' <summary>
    ''' Upper-case simple names of assemblies already emitted; GenerateProjectFile resets it before
    ''' any call to AppendAssemblyReference, which reads it without a null check.
    ''' </summary>
    Private _assemblyNames As List(Of String)
    Private _guid As String
    ''' <summary>
    ''' Stays Nothing until the first EnsureIndirectAssemblyReferences call; once it is set, later
    ''' calls return at once, so the indirect scan runs only once per project.
    ''' </summary>
    Private _indirectReferencedAssemblies As List(Of Assembly)
    Private _projectDump As String
    Private _resourceFileName As String = String.Empty
    Private _resourceFileText As String
    Private _sccFileText As String
    Private _sccSettings As String
    ''' <summary>
    ''' A new random GUID for each run unless AnalyzeCompatibleExecutable replaces it with the GUID
    ''' of the compatible type library; GenerateAssemblyInfo emits it as the assembly Guid.
    ''' </summary>
    Private _typeLibGuid As String = System.Guid.NewGuid().ToString()
    Private _typeLibVersion As New System.Version(1, 0)

    ''' <summary>
    ''' Reads the project text immediately, so the file must exist when the object is created;
    ''' FilePath is the project folder used to resolve every relative path later on.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal solution As VBSolution)
        Me.FileName = fileName
        Me.Solution = solution
        Me.FilePath = Path.GetDirectoryName(fileName)
        Me.FileText = ParseHelpers.ReadTextFile(fileName, False)
        Me.IsVisualBasic3 = Functions.EqualStrings(Path.GetExtension(fileName), ".mak")
        ' always use "our" VBLibrary assembly, even when we're analyzing VBLibrary itself 
        Me._referencedAssemblies.Add(ExternalObjectsHelpers.LibraryAssembly)
        ' notify the extender
        ExtenderManager.Notify(OperationType.ProjectRead, solution, Me, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A shared wrapper so that ParseStatements can pass the same method to Parallel.ForEach and to
    ''' its sequential loop.
    ''' </summary>
    Private Shared Sub ParseStatementsProc(ByVal item As VBProjectItem)
        item.ParseStatements()
    End Sub

    Public Sub AddAssemblyReference(ByVal asmName As String)
        ' load the referenced assembly
        Dim asm As Assembly
        If Path.IsPathRooted(asmName) Then
            asm = VBLibrary.AssemblyLoader.LoadFile(asmName, False, False)
        Else
            asm = VBLibrary.AssemblyLoader.Load(asmName, False)
        End If
        ' if the assembly was found, update _referencedAssemblies 
        If asm Is Nothing Then
            Solution.LogException(ParserMessageCategory.GenerationError, My.Resources.Resources.FailOnAddReferenceAssembly, asmName)
        Else
            If Not _referencedAssemblies.Contains(asm) Then
                _referencedAssemblies.Add(asm)
            End If
            _explicitlyReferencedAssemblies.Add(asm)
        End If
    End Sub

    ''' <summary>
    ''' Turns an Object={guid}#version#lcid; file line into a control Reference: for
    ''' "Object={G}#2.0#0; grid.ocx" it stores Guid G, Version 2.0, Lcid 0 and FileName grid.ocx,
    ''' leaving Name for ResolveReferences to look up.
    ''' </summary>
    Private Sub AddControlReference(ByVal match As Match)
        Dim refer As New Reference()
        refer.Guid = match.Groups("objguid").Value
        refer.Version = match.Groups("objversion").Value
        refer.Lcid = match.Groups("objlcid").Value
        ' extract the filename
        refer.FileName = match.Groups("objname").Value
        refer.IsControl = True
        _references.SafeAdd(refer)
    End Sub

    ''' <summary>
    ''' Turns a Reference=*\G{guid}#version#lcid#file#name line into a library Reference; for
    ''' "...{G}#2.0#0#lib.tlb#Lib1" the groups give Version 2.0, Lcid 0, FileName lib.tlb and Name
    ''' Lib1.
    ''' </summary>
    Private Sub AddLibraryReference(ByVal match As Match)
        Dim refer As New Reference()
        ' get the reference GUID
        refer.Guid = match.Groups("refguid").Value
        ' get other information directly from the file
        refer.Version = match.Groups("version").Value
        refer.Lcid = match.Groups("lcid").Value
        refer.FileName = match.Groups("filename").Value
        refer.Name = match.Groups("name").Value
        ' adjust typelib name
        If refer.Name.EndsWithChar("#"c) Then
            ' the typelib name was followed by a "#", so append it to the filename
            refer.FileName &= "#" & refer.Name.Substring(0, refer.Name.Length - 1)
            ' Text before a trailing '#' in the name group belongs to the file path: FileName
            ' x.dll with name "3#" becomes x.dll#3 and Name becomes empty. ResolveReferences keeps
            ' such a reference only if the VBProjectReference it builds has a non-empty Name.
            refer.Name = String.Empty
        End If
        _references.SafeAdd(refer)
    End Sub

    ''' <summary>
    ''' Stores one Name=Value project line. ParseItem may call it from several threads, so the
    ''' check-then-add below runs under the solution lock. Functions.DeleteDelimiters strips the
    ''' double-quote delimiters from the value, so Title="Calc" is stored as Calc.
    ''' </summary>
    Private Sub AddProperty(ByVal match As Match)
        Dim PropName As String = match.Groups("propname").Value
        Dim propValue As String = match.Groups("propvalue").Value
        ' remove surrounding double quotes
        propValue = Functions.DeleteDelimiters(propValue, """"c)
        ' we need this lock before checking whether property is already present
        SyncLock Solution.Locker
            ' Older project files use different names: ExeName becomes ExeName32 and Command
            ' becomes Command32, so later GetProperty calls work for both formats. Title is also
            ' stored as Name, which Parse requires.
            If IsVisualBasic3 Then
                If Functions.IsAnyOf(PropName, "ExeName", "Command") Then
                    ' convert VB3 ExeName and Command to their VB4 names
                    PropName &= "32"
                ElseIf Functions.EqualStrings(PropName, "Title") Then
                    ' convert VB3 Title to VB4-style Name
                    _properties.Add("Name", propValue)
                End If
            End If
            ' ignore if this property is already present
            If Not _properties.ContainsKey(PropName) Then
                ' The first occurrence wins; a duplicate is dropped and only triggers a
                ' conditional debug break.
                _properties.Add(PropName, propValue)
            Else
                VB6SpecialMethods.ConditionalBreak(1)
            End If
        End SyncLock
    End Sub

    Friend Sub AnalyzeCompatibleExecutable()
        If Me.Kind <> ProjectKind.ActiveXDll Then
            Exit Sub
        End If

        Dim pragma As VBPragma = Me.Symbol.SearchPragma("binarycompatibility")
        If pragma Is Nothing Then
            Exit Sub
        End If

        Dim compatibleEXE32 As String = GetProperty("CompatibleEXE32", "")
        Dim compatibleMode As String = GetProperty("CompatibleMode", "")
        If compatibleEXE32.Length = 0 OrElse compatibleMode <> "2" Then
            'CompatibleEXE32 property is used only in Binary Compatibility mode
            If CBool(pragma.Arguments(0)) Then
                compatibleEXE32 = GetProperty("ExeName32", "")
                compatibleMode = "2"
            End If
        End If

        If compatibleEXE32.Length = 0 OrElse compatibleMode <> "2" Then
            Exit Sub
        End If

        'Binary Compatibility contains relative path
        compatibleEXE32 = ParseHelpers.CombinePath(FilePath, compatibleEXE32)
        If Not File.Exists(compatibleEXE32) Then
            Exit Sub
        End If

        Dim typeLibFile As String = compatibleEXE32
        Dim prjPIADirectory As String = String.Empty
        Dim version As String = String.Empty
        Dim lcid As String = String.Empty
        Dim piaDisplayName As String = String.Empty
        Dim isNativeNetAssembly As Boolean = False
        ' The empty strings and the False flag are passed in as starting values for
        ' CreateInteropAssembly; only the returned assembly is used afterwards.
        Dim interopAssembly As Assembly = VBProjectReference.CreateInteropAssembly(typeLibFile, prjPIADirectory, version, lcid, Me,
                                                                piaDisplayName, isNativeNetAssembly, False)

        If interopAssembly Is Nothing Then
            Exit Sub
        End If

        Dim typeLibVer As TypeLibVersionAttribute = Functions.GetCustomAttribute(Of TypeLibVersionAttribute)(interopAssembly)
        Dim typeLibGuid As GuidAttribute = Functions.GetCustomAttribute(Of GuidAttribute)(interopAssembly)
        ' Both attributes are needed: their values replace the random type library GUID and the
        ' 1.0 version chosen when the object was created.
        If typeLibVer Is Nothing OrElse typeLibGuid Is Nothing Then
            Exit Sub
        End If

        Me._typeLibVersion = New System.Version(typeLibVer.MajorVersion, typeLibVer.MinorVersion)
        Me._typeLibGuid = typeLibGuid.Value

        'Analyze created assembly types to identify the compatible executable com class types
        For Each tp As Type In Functions.GetAssemblyTypes(interopAssembly, False)
            Dim classGuid As GuidAttribute = Functions.GetCustomAttribute(Of GuidAttribute)(tp)

            If classGuid Is Nothing Then
                Continue For
            End If

            Dim typeName As String = tp.Name
            Dim classInfo As New ComClassInfo
            classInfo.ClassID = classGuid.Value

            If tp.IsEnum OrElse tp.IsValueType Then
                ComClassInfos.Add(typeName, classInfo)
            ElseIf typeName.EndsWith("Class", StringComparison.Ordinal) Then
                typeName = typeName.Remove(typeName.Length - 5)
                Dim tpClass As Type = interopAssembly.GetType(tp.Namespace & "." & typeName)
                Dim interfaceGuid As GuidAttribute = Nothing

                If tpClass IsNot Nothing Then
                    interfaceGuid = Functions.GetCustomAttribute(Of GuidAttribute)(tpClass)
                    Dim coClass As CoClassAttribute = Functions.GetCustomAttribute(Of CoClassAttribute)(tpClass)

                    ' The lookup is accepted only when the candidate has a CoClass attribute
                    ' pointing back at this exact type, and, if it is an interface, also has its
                    ' own Guid attribute; otherwise it is discarded.
                    If (tpClass.IsInterface AndAlso interfaceGuid Is Nothing) OrElse
                       coClass Is Nothing OrElse Not coClass.CoClass Is tp Then
                        tpClass = Nothing
                    End If
                End If

                If tpClass Is Nothing Then
                    tpClass = interopAssembly.GetType(tp.Namespace & "." & typeName)
                    If tpClass IsNot Nothing Then
                        interfaceGuid = Functions.GetCustomAttribute(Of GuidAttribute)(tpClass)
                        Dim coClass As CoClassAttribute = Functions.GetCustomAttribute(Of CoClassAttribute)(tpClass)

                        If (tpClass.IsInterface AndAlso interfaceGuid Is Nothing) OrElse
                           coClass Is Nothing OrElse Not coClass.CoClass Is tp Then

                            tpClass = Nothing
                        End If
                    End If
                End If

                If tpClass IsNot Nothing Then
                    classInfo.InterfaceID = interfaceGuid.Value
                    Dim eventsInterface As ComSourceInterfacesAttribute =
                        Functions.GetCustomAttribute(Of ComSourceInterfacesAttribute)(tp)

                    ' The events GUID is optional: it is copied only when the ComSourceInterfaces
                    ' attribute names a type that exists in the interop assembly and carries a
                    ' Guid.
                    If eventsInterface IsNot Nothing Then
                        Dim tpEvents As Type = interopAssembly.GetType(eventsInterface.Value)
                        If tpEvents IsNot Nothing Then
                            Dim eventGuid As GuidAttribute = Functions.GetCustomAttribute(Of GuidAttribute)(tpEvents)
                            If eventGuid IsNot Nothing Then
                                classInfo.EventsID = eventGuid.Value
                            End If
                        End If
                    End If

                    ComClassInfos.Add(typeName, classInfo)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Emits one &lt;Reference&gt; element for an assembly into sb, and records its path in
    ''' referenceList. forceAdd makes the method skip the check against this project's own assembly,
    ''' the duplicate-name check, the alias lookup and the framework and project filters. Assemblies
    ''' that live outside the GAC and have no primary interop copy are copied through
    ''' Solution.SupportDLLs.
    ''' </summary>
    Private Sub AppendAssemblyReference(ByVal sb As StringBuilder,
                                        ByVal asm As Assembly, ByVal referenceList As List(Of String), _
                                        Optional ByVal forceAdd As Boolean = False)
        If asm Is Nothing Then
            ' some assemblies might not be found if this is not a respin
            Exit Sub
        End If

        ' don't output reference to ourselves (must have been added because of types declared in an added .vb file)
        If asm Is Types.VBProject.Assembly AndAlso Not forceAdd Then
            Exit Sub
        End If

        Dim key As String = asm.FullName.Split(","c)(0).ToUpper()
        If _assemblyNames.Contains(key) Then
            ' exit if we've already added an assembly with this name
            If Not forceAdd Then
                Exit Sub
            End If
        Else
            _assemblyNames.Add(key)
        End If

        ' keep a flag to remember whether this is a temporary PIA
        Dim isTemporaryPIA As Boolean

        ' Non-forced references go through three filters: interop assemblies may be swapped for a
        ' native .NET alias, and framework or discardable type libraries are dropped, as are
        ' assemblies with the same name as a referenced project.
        If Not forceAdd Then
            ' Convert VB6Interop to the VB runtime
            asm = FindAssemblyNetAlias(asm)

            ' ignore framework assemblies
            If ParseHelpers.IsFrameworkName(key, True) OrElse SpecialRulesManager.IsDiscardableTypeLibrary(asm.GetName.Name, Me) Then
                Exit Sub
            End If

            ' ignore .NET assemblies referenced by other projects
            For Each projRef As VBProjectReference In ProjectReferences
                If projRef.Kind = ProjectReferenceKind.Project AndAlso Functions.EqualStrings(projRef.Project.Name, key) Then
                    Exit Sub
                End If
            Next
        End If

        ' look for the assembly in the Runtime folder
        Dim primaryInterop As Assembly = TranslateHelpers.FindAssemblyInKnownPaths(asm.GetName.FullName, False)
        If primaryInterop IsNot Nothing Then
            asm = primaryInterop
        End If

        ' Otherwise a match in the system Primary Interop Assemblies folder marks the reference as
        ' a temporary PIA, which later gets an empty HintPath.
        If primaryInterop Is Nothing Then
            ' look in the list of Primary Interop Assemblies
            Dim baseFolder As String = Path.Combine(Functions.GetProgramFilesPath(), "Microsoft.NET\Primary Interop Assemblies")
            primaryInterop = TranslateHelpers.FindAssembly(asm.GetName.Name, baseFolder, False, True, Nothing)
            If primaryInterop IsNot Nothing Then
                isTemporaryPIA = True
            End If
        End If

        ' get the file locations of the primary and temporary assemblies (if any)
        Dim referencedAssemblyPath As String = VBLibrary.AssemblyLoader.GetLocation(asm)
        Dim pRefAssemblyPath As String = referencedAssemblyPath

        ' Without a file location nothing is emitted at all. Assemblies outside the GAC are marked
        ' Private so that they are copied next to the output.
        If Not String.IsNullOrEmpty(referencedAssemblyPath) Then
            ' use a local copy if this is not a system assembly
            Dim copyLocal As Boolean = Not asm.GlobalAssemblyCache
            Dim addToSupportDLLs As Boolean

            ' A private assembly with no primary interop copy is referenced from the support DLL
            ' folder, and the original file is queued in Solution.SupportDLLs for copying.
            If Not asm.GlobalAssemblyCache AndAlso primaryInterop Is Nothing Then
                ' this is a private (COM visible) assembly
                pRefAssemblyPath = Solution.GetFileNameInSupportDLLFolder(pRefAssemblyPath)
                ' force adding it to Solution.SupportDLLs
                addToSupportDLLs = True
            End If

            ' prevent duplicate entries in list
            If Not referenceList.Contains(pRefAssemblyPath) Then
                referenceList.Add(pRefAssemblyPath)
                If addToSupportDLLs Then
                    ' Two different files can map to the same support DLL name. If their sizes
                    ' differ, the second gets a counter suffix: with three entries already
                    ' present, lib.dll becomes lib.dll_3. Same-size files are assumed equal and
                    ' are not added again.
                    If Solution.SupportDLLs.ContainsKey(pRefAssemblyPath) Then
                        ' we already copied an assembly with this name, hence we're copying the second temporary assembly
                        Dim fi1 As New FileInfo(Solution.SupportDLLs(pRefAssemblyPath))
                        Dim fi2 As New FileInfo(referencedAssemblyPath)
                        If fi1.Length <> fi2.Length Then
                            pRefAssemblyPath &= "_" & CStr(Solution.SupportDLLs.Count)
                            Solution.SupportDLLs.Add(pRefAssemblyPath, referencedAssemblyPath)
                        End If
                    Else
                        Solution.SupportDLLs.Add(pRefAssemblyPath, referencedAssemblyPath)
                    End If
                End If
                ' The HintPath is made relative to OutputPath, so Write must not later move the
                ' project to a different output folder.
                pRefAssemblyPath = TranslateHelpers.GetRelativePath(pRefAssemblyPath, OutputPath)
                Dim hintPath As String = OutputCode.FormatCode("<HintPath>§0</HintPath>§n", pRefAssemblyPath)

                ' add an empty hintPath in the case is temporary PIA. 
                ' VS will link with the correct PIA
                If isTemporaryPIA Then hintPath = String.Empty

                ' add the reference to the list of assemblies to be referenced
                OutputCode.AppendCode(sb, "<Reference Include=""§0""><Private>§2</Private><SpecificVersion>False</SpecificVersion>§n§1</Reference>§n",
                                      asm.FullName, hintPath, copyLocal)
            End If
        End If
    End Sub

    Public Sub ApplyPositionalPragmas()
        Dim positionRegex As New Regex("^\s*(?<search>.+?)\s*(?<dir><==|==>|==)\s*(?<pragma>.+?)$")
        For Each item As VBProjectItem In ProjectItems
            Dim itemFileName As String = Path.GetFileName(item.FileName)
            Dim pragmaList As List(Of String) = Nothing
            If Not Me._positionalPragmas.TryGetValue(itemFileName, pragmaList) Then
                Continue For
            End If

            Dim txt As String = item.FileText
            For Each pText As String In pragmaList
                Dim positionMatch As Match = positionRegex.Match(pText)
                Dim searchText As String = positionMatch.Groups("search").Value
                Dim insertText As String = positionMatch.Groups("pragma").Value & vbCrLf
                Dim direction As String = positionMatch.Groups("dir").Value
                ' search text must be at start of line
                Dim searchPattern As String = "(?<=^|\n).*?" & Regex.Escape(searchText) & ".*?\r?\n"
                Dim searchMatch As Match = Regex.Match(txt, searchPattern, RegexOptions.IgnoreCase)
                If positionMatch.Success AndAlso searchMatch.Success Then
                    Dim index As Integer = searchMatch.Index
                    If direction = "==>" Then
                        index += searchMatch.Length
                    ElseIf direction = "==" Then
                        ' remove old text
                        txt = txt.Substring(0, index) & txt.Substring(index + searchMatch.Length)
                    End If
                    ' add text
                    txt = txt.Substring(0, index) & insertText & txt.Substring(index)
                    ' remember that this item uses positional pragmas
                    item.UsesPositionalPragmas = True
                End If
            Next
            ' store back to file
            item.FileText = txt
            item.IsModified = False
        Next
    End Sub

    Public Sub Convert()
        Solution.LogInfo(My.Resources.Resources.ConvertingProject, Me.FileName)
        ' An executable older than its sources only produces a warning; conversion goes on.
        If Not IsUpToDate() Then
            Solution.LogWarning(ParserMessageCategory.OutdatedProjectWarning, My.Resources.Resources.OutdatedExecutable)
        End If

        ' parse pragmas
        For Each pragma As VBPragma In PreparsedPragmas
            ' Passing True makes ProcessPragma handle addreference, addsourcefile, adddatafile and
            ' addprojectreference, which it ignores in the parse pass.
            ProcessPragma(pragma, True)
        Next

        ' Called before the items convert, and it writes the temporary .resx files in the current
        ' directory that GenerateResourcesDesigner later passes to ResGen; the two must run in
        ' this order.
        ResourcesResxFileText = GenerateResourcesResx()

        ' Items may convert concurrently unless single-threaded mode is on, so conversion code
        ' must not rely on the order of the items.
        If Not MigrationFixes.SingleThreaded Then
            Parallel.ForEach(Me.ProjectItems, Sub(item) item.Convert())
        Else
            ' compile all constructs into .NET constructs in each project item
            For Each item As VBProjectItem In Me.ProjectItems
                item.Convert()
            Next
        End If


        ' create the Windows Form file
        ProjectFileText = GenerateProjectFile()
        ApplicationDesignerFileText = GenerateApplicationDesigner()
        ApplicationMyappFileText = GenerateApplicationMyapp()
        ResourcesDesignerFileText = GenerateResourcesDesigner()
        SettingsDesignerFileText = GenerateSettingsDesigner()
        SettingsSettingsFileText = GenerateSettingsSettings()
        VisualBasic6SupportFileText = GenerateVisualBasic6Support()
        AssemblyInfoFileText = GenerateAssemblyInfo()
        ' notify conversion completed
        ExtenderManager.Notify(OperationType.ProjectConvertCompleted, Solution, Me, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Writes the Compile and EmbeddedResource entries for the .vbproj: converted items first, then
    ''' files added by addsourcefile, copied or linked. sbItems and sbResources later replace the
    ''' matching "****" markers.
    ''' </summary>
    Private Sub CreateProjectItems(ByVal sbItems As StringBuilder, ByVal sbResources As StringBuilder)
        ' add all files
        For Each prjItem As VBProjectItem In ProjectItems
            If prjItem.MustBeExcluded Then Continue For ' skip that item if flagged for exclusion

            ' Modules, classes and data environments need one Compile entry. Forms, MDI forms,
            ' user controls, property pages and user documents also need a designer file entry;
            ' their .resx entry is added only when the item has resources.
            Select Case prjItem.Kind
                Case ProjectItemKind.Module, ProjectItemKind.Class, ProjectItemKind.DataEnvironment
                    ' module or class
                    OutputCode.AppendCode(sbItems, "      <Compile Include=""§0"" />§n", prjItem.NetFileName)
                Case ProjectItemKind.Form, ProjectItemKind.MDIForm
                    ' this supports order independent form translation
                    OutputCode.AppendCode(sbItems, "      <Compile Include=""§0"" />§n", prjItem.NetFileName)
                    OutputCode.AppendCode(sbItems, "      <Compile Include=""§1"">§n         <DependentUpon>§0</DependentUpon>§n         <SubType>Form</SubType>§n      </Compile>§n", prjItem.NetFileName, prjItem.NetDesignerFileName)
                    If prjItem.Resources.Count > 0 Then
                        OutputCode.AppendCode(sbResources, "      <EmbeddedResource Include=""§1"">§n          <SubType>Designer</SubType>§n          <DependentUpon>§0</DependentUpon>§n    </EmbeddedResource>§n", prjItem.NetFileName, prjItem.NetResourcesFileName)
                    End If
                Case ProjectItemKind.UserControl, ProjectItemKind.PropertyPage, ProjectItemKind.UserDocument
                    ' user control, property page, user document
                    OutputCode.AppendCode(sbItems, "      <Compile Include=""§0"" >§n         <SubType>UserControl</SubType>§n      </Compile>§n", prjItem.NetFileName)
                    OutputCode.AppendCode(sbItems, "      <Compile Include=""§1"">§n         <DependentUpon>§0</DependentUpon>§n      </Compile>§n", prjItem.NetFileName, prjItem.NetDesignerFileName)
                    If prjItem.Resources.Count > 0 Then
                        OutputCode.AppendCode(sbResources, "      <EmbeddedResource Include=""§1"">§n          <SubType>Designer</SubType>§n          <DependentUpon>§0</DependentUpon>§n    </EmbeddedResource>§n", prjItem.NetFileName, prjItem.NetResourcesFileName)
                    End If
            End Select
        Next

        'add the new files for fixing issues
        For Each additionalSourceFile As KeyValuePair(Of String, ProjectItemKind) In Me._additionalSourceFiles
            Dim netFileName As String = Path.GetFileName(additionalSourceFile.Key)
            Dim itemKind As ProjectItemKind = additionalSourceFile.Value

            If itemKind = ProjectItemKind.Form OrElse itemKind = ProjectItemKind.UserControl Then
                Dim designerFileName As String = Path.ChangeExtension(netFileName, ".Designer.vb")
                Dim resxFileName As String = Path.ChangeExtension(additionalSourceFile.Key, ".resx")
                OutputCode.AppendCode(sbItems, "      <Compile Include=""§0"" >§n         <SubType>§1</SubType>§n      </Compile>§n", netFileName, itemKind.ToString())
                OutputCode.AppendCode(sbItems, "      <Compile Include=""§0"">§n         <DependentUpon>§1</DependentUpon>§n         <SubType>§2</SubType>§n      </Compile>§n", designerFileName, netFileName, itemKind.ToString())
                If File.Exists(resxFileName) Then
                    OutputCode.AppendCode(sbResources, "      <EmbeddedResource Include=""§0"">§n          <SubType>Designer</SubType>§n          <DependentUpon>§1</DependentUpon>§n    </EmbeddedResource>§n", Path.GetFileName(resxFileName), netFileName)
                End If
            Else
                OutputCode.AppendCode(sbItems, "      <Compile Include=""§0"" />§n", netFileName)
            End If
        Next

        'add linked files outside of the project folder
        For Each addedFile As KeyValuePair(Of String, ProjectItemKind) In Me._additionalLinkedFiles
            Dim netFileName As String = Path.GetFileName(addedFile.Key)
            Dim itemKind As ProjectItemKind = addedFile.Value
            Dim linkPath As String = TranslateHelpers.GetRelativePath(addedFile.Key, OutputPath)

            If itemKind = ProjectItemKind.Form OrElse itemKind = ProjectItemKind.UserControl Then
                Dim designerFileName As String = Path.ChangeExtension(addedFile.Key, ".Designer.vb")
                Dim resxFileName As String = Path.ChangeExtension(addedFile.Key, ".resx")
                OutputCode.AppendCode(sbItems, "      <Compile Include=""§0"" >§n         <Link>§1</Link>         <SubType>§2</SubType>      </Compile>§n", linkPath, netFileName, itemKind.ToString())
                OutputCode.AppendCode(sbItems, "      <Compile Include=""§0"">§n         <Link>§1</Link>§n         <DependentUpon>§2</DependentUpon>§n      </Compile>§n", TranslateHelpers.GetRelativePath(designerFileName, OutputPath), Path.GetFileName(designerFileName), netFileName)
                If File.Exists(resxFileName) Then
                    OutputCode.AppendCode(sbResources, "      <EmbeddedResource Include=""§0"">§n         <Link>§1</Link>§n          <SubType>Designer</SubType>§n          <DependentUpon>§2</DependentUpon>§n    </EmbeddedResource>§n", TranslateHelpers.GetRelativePath(resxFileName, OutputPath), Path.GetFileName(resxFileName), netFileName)
                End If
            Else
                OutputCode.AppendCode(sbItems, "      <Compile Include=""§0"" >§n        <Link>§1</Link>§n      </Compile>§n", linkPath, netFileName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Converts matching TypeLib, Object and referenced-project entries into project references
    ''' first, then creates symbols only for project-kind references. ToArray takes a snapshot, so
    ''' the loop is not affected if the list changes while symbols are created.
    ''' </summary>
    Public Sub CreateProjectReferenceSymbols()
        ResolveProjectReferences()

        ' create symbols for all symbols over which we depend
        For Each projRef As VBProjectReference In ProjectReferences.Where(Function(r) r.Kind = ProjectReferenceKind.Project).ToArray()
            projRef.CreateSymbols()
        Next

        ' notify the extender
        ExtenderManager.Notify(OperationType.ProjectCreateProjectReferencesCompleted, Solution, Me, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Resolves the raw references into ProjectReferences, then creates symbols for library and
    ''' type library references only; project references are handled by
    ''' CreateProjectReferenceSymbols.
    ''' </summary>
    Public Sub CreateReferenceSymbols()
        ResolveReferences()

        ' create symbols for all symbols over which we depend
        For Each projRef As VBProjectReference In ProjectReferences.Where(Function(r) r.Kind = ProjectReferenceKind.VBLibrary OrElse r.Kind = ProjectReferenceKind.TypeLib).ToArray()
            projRef.CreateSymbols()
        Next
    End Sub

    ''' <summary>
    ''' Makes sure the assembly that defines a type, and the assemblies and COM files its VB6Object
    ''' attribute depends on, are referenced by the generated project. The body runs under the
    ''' solution lock because items may call it concurrently. A null type or a type seen before
    ''' returns at once.
    ''' </summary>
    Public Sub EnsureDllIsReferenced(ByVal type As Type)
        SyncLock Solution.Locker
            If type Is Nothing OrElse ReferencedTypes.ContainsKey(type) Then
                Exit Sub
            End If

            ReferencedTypes.Add(type, type.FullName)

            ' add assembly if it's defined in a different assembly
            Dim asm As Assembly = type.Assembly
            ' Types from this project's own assembly need no reference and have no dependencies to
            ' check.
            If asm Is Types.VBProject.Assembly Then
                Exit Sub
            End If

            If Not Me._referencedAssemblies.Contains(asm) Then
                Me._referencedAssemblies.Add(asm)
            End If

            Dim vb6Attribute As VBLibrary.VB6ObjectAttribute = Functions.GetCustomAttribute(Of VBLibrary.VB6ObjectAttribute)(type)
            If vb6Attribute IsNot Nothing AndAlso vb6Attribute.DependsOnAssemblies.Length > 0 Then
                Dim basePath As String = Path.GetDirectoryName(VBLibrary.AssemblyLoader.GetLocation(asm))

                ' DependsOnAssemblies is a comma-separated list. Each entry is first matched by
                ' simple name against the assemblies the defining assembly references; for
                ' "Dep.dll" the short name Dep is compared.
                For Each asmName As String In vb6Attribute.DependsOnAssemblies.Split(","c)
                    Dim refAssembly As Assembly = Nothing
                    Dim asmFile As String = Nothing
                    Dim refName As AssemblyName = Nothing

                    'Search assemblyName in Xaml dependencies
                    Dim shortName As String = Path.GetFileNameWithoutExtension(asmName)
                    For Each asmRefName As AssemblyName In asm.GetReferencedAssemblies()
                        If Functions.EqualStrings(asmRefName.Name, shortName) Then
                            refName = asmRefName
                            Exit For
                        End If
                    Next

                    ' With no match, the file is looked for in the defining assembly's folder, and
                    ' otherwise a path under a Support Files folder three levels up is tried.
                    If refName Is Nothing Then
                        'Xaml dependency not found; search in folder

                        asmFile = ParseHelpers.CombinePath(basePath, asmName)

                        If Not File.Exists(asmFile) Then
                            'Second try (Support Files)
                            asmFile = ParseHelpers.CombinePath("..\..\..\Support Files", asmFile)
                        End If
                    End If

                    If refName IsNot Nothing Then
                        refAssembly = VBLibrary.AssemblyLoader.Load(refName, False)
                    Else
                        refAssembly = VBLibrary.AssemblyLoader.LoadFile(asmFile, False, False)
                    End If

                    If refAssembly Is Nothing Then
                        Solution.LogException(ParserMessageCategory.GenerationError, My.Resources.Resources.RequiredAssemblyNotFound, asmName, type.FullName)
                    ElseIf Not ParseHelpers.IsFrameworkName(refAssembly.FullName, True) AndAlso Not Me._referencedAssemblies.Contains(refAssembly) Then
                        Me._referencedAssemblies.Add(refAssembly)
                    End If
                Next
            End If

            ' DependsOnComClasses names COM classes. Each one's file is registered once in
            ' Solution.SupportDLLs under its support folder name; a class whose file is missing is
            ' logged.
            If vb6Attribute IsNot Nothing AndAlso vb6Attribute.DependsOnComClasses.Length > 0 Then
                For Each comClass As String In vb6Attribute.DependsOnComClasses.Split(","c)
                    Dim comFile As String = ParseHelpers.GetFileNameFromCOMClassName(comClass)

                    If comFile Is Nothing OrElse Not File.Exists(comFile) Then
                        Solution.LogException(ParserMessageCategory.GenerationError, My.Resources.Resources.COMLibraryNotFound, comClass, type.FullName)
                    Else
                        Dim dllName As String = Solution.GetFileNameInSupportDLLFolder(comFile)
                        If Not Solution.SupportDLLs.ContainsKey(dllName) Then
                            Solution.SupportDLLs.Add(dllName, comFile)
                        End If
                    End If
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Scans, once per project, the public members of referenced class types in non-built-in
    ''' references, to add references to the assemblies or projects that those members' types come
    ''' from.
    ''' </summary>
    Private Sub EnsureIndirectAssemblyReferences()
        If _indirectReferencedAssemblies Is Nothing Then
            _indirectReferencedAssemblies = New List(Of Assembly)

            For Each projRef As VBProjectReference In Me.ProjectReferences.ToArray()
                ' skip built-in libraries
                If Functions.IsAnyOf(projRef.Name, "VB", "VBA", "VBRUN", "stdole") Then
                    Continue For
                End If

                ' check only .NET libraries, projects and type libraries stored in DLL files
                If Not (projRef.Kind = ProjectReferenceKind.VBLibrary OrElse
                        projRef.Kind = ProjectReferenceKind.Project OrElse
                        ((projRef.Kind <> ProjectReferenceKind.VBLibrary OrElse Not String.IsNullOrEmpty(projRef.FileName)) AndAlso Functions.IsDllFile(projRef.FileName))) Then

                    Continue For
                End If

                For Each typeSymb As VBSymbol In projRef.TypeSymbols
                    If typeSymb.Kind <> SymbolKind.Enum AndAlso typeSymb.IsClass() AndAlso typeSymb.IsReferenced(False) Then
                        ' analyze the base type and implemented interfaces
                        EnsureIndirectAssemblyReferences(projRef, typeSymb)
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' For a type backed by a reflected Type, it adds references for the base type, the interfaces
    ''' and the types of public referenced members; for a type declared in source, it adds project
    ''' references for implemented interfaces and member types.
    ''' </summary>
    Private Sub EnsureIndirectAssemblyReferences(ByVal prjRef As VBProjectReference, ByVal typeSymb As VBSymbol)
        Dim asmType As Type = TryCast(typeSymb.Value, Type)
        Dim isComType As Boolean = asmType IsNot Nothing
        If isComType Then
            ' The COM type is first mapped to its .NET counterpart, so the base type and
            ' interfaces come from the type the converted code will actually use.
            asmType = Functions.ConvertTypeNameToNetType(asmType.FullName, asmType, False)
            ' add project references if base type and interfaces are defined in other libraries
            EnsureDllIsReferenced(asmType.BaseType)
            For Each tp As Type In asmType.GetInterfaces()
                EnsureDllIsReferenced(tp)
            Next
        Else
            Dim prjItem As VBProjectItem = typeSymb.GetProjectItem()
            ' Source types whose item or project cannot be found are skipped entirely, including
            ' their members.
            If prjItem Is Nothing OrElse prjItem.Symbol.GetProjectSymbol() Is Nothing Then
                Exit Sub
            End If
            For Each interfaceName As String In prjItem.ImplementedInterfaces
                Dim interfaceSymb As VBSymbol = prjItem.FindSymbol(interfaceName, Nothing, True, Nothing, "")
                EnsureProjectIsReferenced(interfaceSymb)
            Next
        End If

        ' Only public variables, properties, functions and subs that are actually referenced are
        ' examined.
        For Each symb As VBSymbol In typeSymb.Symbols
            ' analyze only public symbols declared in type symbol
            If symb.IsPublic() Then
                ' check only public variables, properties and methods
                If symb.Kind = SymbolKind.ClassVar OrElse
                   symb.Kind = SymbolKind.Property OrElse
                   symb.Kind = SymbolKind.Function OrElse
                   symb.Kind = SymbolKind.Sub Then

                    ' add project reference if symbol is referenced
                    If symb.IsReferenced(False) Then
                        If isComType Then
                            ' Only the first public instance member with this name is examined, so
                            ' for overloaded methods only one overload's types are checked.
                            Dim members() As MemberInfo = asmType.GetMember(symb.Name, BindingFlags.Instance Or BindingFlags.Public)
                            If members IsNot Nothing AndAlso members.Length > 0 Then
                                Dim member As MemberInfo = members(0)
                                Dim memberType As Type = Nothing
                                Dim parameters As ParameterInfo() = Nothing
                                If TypeOf member Is FieldInfo Then
                                    memberType = CType(member, FieldInfo).FieldType
                                ElseIf TypeOf member Is PropertyInfo Then
                                    Dim propInfo As PropertyInfo = CType(member, PropertyInfo)
                                    memberType = propInfo.PropertyType
                                    If propInfo.GetGetMethod IsNot Nothing Then
                                        parameters = propInfo.GetGetMethod.GetParameters()
                                    End If
                                ElseIf TypeOf member Is MethodInfo Then
                                    Dim methInfo As MethodInfo = CType(member, MethodInfo)
                                    memberType = methInfo.ReturnType
                                    parameters = methInfo.GetParameters()
                                End If
                                If memberType IsNot Nothing Then
                                    EnsureDllIsReferenced(memberType)
                                End If
                                If parameters IsNot Nothing Then
                                    For Each param As ParameterInfo In parameters
                                        EnsureDllIsReferenced(param.ParameterType)
                                    Next
                                End If
                            End If
                        Else
                            ' analyze only non-sub methods
                            If symb.Kind <> SymbolKind.Sub Then
                                EnsureProjectIsReferenced(symb.TypeSymbol)
                            End If
                            ' analyze parameters of properties and methods
                            If symb.Kind <> SymbolKind.ClassVar Then
                                For Each paramSymb As VBSymbol In symb.Parameters
                                    EnsureProjectIsReferenced(paramSymb)
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Adds a project reference to the project that owns a type symbol, unless a project reference
    ''' to it already exists. Each symbol is handled at most once, and symbols with no owning
    ''' project are ignored.
    ''' </summary>
    Private Sub EnsureProjectIsReferenced(ByVal typeSymb As VBSymbol)
        If typeSymb Is Nothing OrElse _checkedSymbols.ContainsKey(typeSymb) Then
            Exit Sub
        End If

        _checkedSymbols.Add(typeSymb, False)

        Dim prjSymbol As VBSymbol = typeSymb.GetProjectSymbol()
        If prjSymbol IsNot Nothing Then
            Dim prjTest As VBProject = TryCast(prjSymbol.Value, VBProject)
            If prjTest IsNot Nothing Then
                ' add reference to project
                For Each prjRef As VBProjectReference In ProjectReferences
                    If prjRef.Kind = ProjectReferenceKind.Project AndAlso prjRef.ReferencedProject Is prjTest Then
                        ' already referenced
                        Exit Sub
                    End If
                Next
                ProjectReferences.Add(New VBProjectReference(Me, prjTest))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps an interop assembly imported from a type library to a native .NET assembly that
    ''' implements the same library, when the VB6Object attributes name one; otherwise the input is
    ''' returned.
    ''' </summary>
    Private Function FindAssemblyNetAlias(ByVal comAsm As Assembly) As Assembly
        If Functions.GetCustomAttribute(Of ImportedFromTypeLibAttribute)(comAsm) Is Nothing Then
            ' if not imported from COM, this is a real .NET assembly so return it
            Return comAsm
        End If

        Dim libName As String = comAsm.GetName().Name
        Dim key As String = libName & "."
        Dim netAssembly As Assembly = Nothing

        '  Filter the Managed DBAccess classes and return the COM based ADODB assembly
        If Functions.IsAnyOf(libName, "MSDATASRC") Then
            Return comAsm
        End If

        ' look for a VB6Object attribute of a class belonging to this library 
        ' that corresponds to a .NET assembly with possible COM clients 
        For Each kvp As KeyValuePair(Of Type, VB6ObjectAttribute) In Functions.VB6ObjectAttributes
            Dim attr As VB6ObjectAttribute = kvp.Value
            If Functions.EqualStrings(attr.TypeLibrary, libName) Then
                ' if the typelibrary is that of the com assembly, use it
                Return comAsm
            End If
            If attr.TypeName.StartsWith(key, StringComparison.OrdinalIgnoreCase) Then
                ' same library but different assembly: this must be the alternate .NET dll we're looking for
                ' but check the list of dependent assemblies first
                If attr.DependsOnAssemblies.Length > 0 Then
                    Return comAsm
                End If
                netAssembly = kvp.Key.Assembly
            End If
        Next

        ' if found, return the native assembly
        If netAssembly IsNot Nothing Then
            Return netAssembly
        End If

        ' return original assembly if no other assembly was found
        Return comAsm
    End Function

    ''' <summary>
    ''' Looks up a public symbol by name in module items only, in item order; the first module that
    ''' exports the name wins.
    ''' </summary>
    Public Function FindPublicSymbol(ByVal name As String) As VBSymbol
        ' search items that are modules
        Dim retValue As VBSymbol = Nothing
        For Each item As VBProjectItem In Me.ProjectItems
            If item.Kind = ProjectItemKind.Module Then
                ' check whether an item has a symbol exported with this name
                If item.PublicSymbols.TryGetValue(name, retValue) Then
                    Return retValue
                End If
            End If
        Next
        ' not found
        Return Nothing
    End Function

    ''' <summary>
    ''' Only targets v4.0, v4.5 and v4.6 get an app.config; for others the empty result also makes
    ''' GenerateProjectFile remove the app.config entry.
    ''' </summary>
    Public Function GenerateAppConfigFile() As String
        Dim targetFramework As String = TranslateHelpers.GetFrameworkVersion(TranslateHelpers.GlobalTargetFramework)
        If Not Functions.IsAnyOf(targetFramework, "v4.0", "v4.5", "v4.6") Then
            Return String.Empty
        End If

        Dim templateText As String = ResourceUtils.GetManifestResourceFile("app.config.xml")

        Dim dict As New Dictionary(Of String, String)
        dict.Add("TargetFramework", targetFramework)

        Return TranslateHelpers.ReplacePlaceholders(templateText, dict)
    End Function

    Private Function GenerateApplicationDesigner() As String
        Dim designerText As String = ResourceUtils.GetManifestResourceFile("Application.Designer.vb")

        ' replace the merged code with the application framework code, if needed
        Dim pragma As VBPragma = Me.Symbol.SearchPragma("enableappframework")
        If pragma IsNot Nothing Then
            ' main form and splash screen names may have been renamed
            Dim dict As New StringDictionary(Of String)
            dict.Add("ProjectName", Me.NetName)
            ' Arguments 0 and 1 are main form and splash screen; they go through
            ' GetRenamedProjectItemName, so a renamed form is written under its new .NET name.
            dict.Add("MainForm", GetRenamedProjectItemName(pragma.Arguments(0)))
            dict.Add("SplashScreen", GetRenamedProjectItemName(pragma.Arguments(1)))
            dict.Add("VisualStyles", pragma.Arguments(2))
            ' Argument 3 equal to "1" selects AfterAllFormsClose; any other value selects
            ' AfterMainFormCloses.
            dict.Add("ShutdownStyle", If(pragma.Arguments(3) = "1", "AfterAllFormsClose", "AfterMainFormCloses"))
            dict.Add("SingleInstance", pragma.Arguments(4))

            ' With no splash screen, the generated OnCreateSplashScreen override, with its
            ' attribute line and body, is removed from the template.
            If pragma.Arguments(1).Length = 0 Then
                ' the splash screen argument is empty, use the general framework
                designerText = Regex.Replace(designerText, "<Global\..+> _\r\n.+OnCreateSplashScreen.+\r\n.+\r\n\s*End Sub\r\n", String.Empty)
            End If
            Return TranslateHelpers.ReplacePlaceholders(designerText, dict)
        Else
            ' remove the application framework code
            Dim pos As Integer = designerText.IndexOf("Namespace My", StringComparison.CurrentCulture)
            ' keep only the initial part of the text
            Return designerText.Remove(pos)
        End If
    End Function

    ' generate the text of the start-up myapp file
    Private Function GenerateApplicationMyapp() As String
        Dim templateText As String = ResourceUtils.GetManifestResourceFile("Application.myapp.xml")
        Dim dict As New Dictionary(Of String, String)
        dict.Add("MySubMain", "false")
        dict.Add("MainForm", GetStartupObject())
        dict.Add("SingleInstance", "false")
        dict.Add("ShutdownMode", "0")
        dict.Add("VisualStyles", "false")
        dict.Add("SplashScreen", String.Empty)

        Dim pragma As VBPragma = Me.Symbol.SearchPragma("enableappframework")
        If Not Me.RenderAsDll AndAlso pragma IsNot Nothing Then
            dict.Item("MySubMain") = "true"
            ' Here the main form and splash screen arguments are written as given, while
            ' GenerateApplicationDesigner uses their renamed names.
            dict.Item("MainForm") = pragma.Arguments(0)
            dict.Item("SplashScreen") = pragma.Arguments(1)
            dict.Item("VisualStyles") = pragma.Arguments(2).ToLower
            dict.Item("ShutdownMode") = pragma.Arguments(3)
            dict.Item("SingleInstance") = pragma.Arguments(4).ToLower
        End If

        'Post process myapp file. Delete Splash screen if empty.
        Return Regex.Replace(TranslateHelpers.ReplacePlaceholders(templateText, dict), "\s*<SplashScreen></SplashScreen>", String.Empty)
    End Function

    Private Function GenerateAssemblyInfo() As String
        Dim infoText As String = ResourceUtils.GetManifestResourceFile("AssemblyInfo.vb")

        Dim comvisible As Boolean = Me.Kind <> ProjectKind.Exe
        Dim versionText As String = OutputCode.FormatString("§0.§1.§2.0", GetProperty("MajorVer", "1"), GetProperty("MinorVer", "0"),
                                 GetProperty("RevisionVer", "0"))

        Dim dict As New Dictionary(Of String, String)
        dict.Add("ProjectName", Me.NetName)
        dict.Add("Guid", TranslateHelpers.EmbedInQuotes(Me._typeLibGuid, False))
        dict.Add("Version", TranslateHelpers.EmbedInQuotes(versionText, False))
        dict.Add("Title", TranslateHelpers.EmbedInQuotes(GetProperty("Title", Me.NetName), False))
        dict.Add("Description", TranslateHelpers.EmbedInQuotes(GetProperty("VersionComments", String.Empty), False))
        dict.Add("Company", TranslateHelpers.EmbedInQuotes(GetProperty("VersionCompanyName", String.Empty), False))
        dict.Add("Product", TranslateHelpers.EmbedInQuotes(GetProperty("VersionProductName", String.Empty), False))
        dict.Add("Copyright", TranslateHelpers.EmbedInQuotes(GetProperty("VersionLegalCopyright", String.Empty), False))
        dict.Add("Trademark", TranslateHelpers.EmbedInQuotes(GetProperty("VersionLegalTrademarks", String.Empty), False))
        dict.Add("HelpFile", TranslateHelpers.EmbedInQuotes(GetProperty("HelpFile", String.Empty), False))
        dict.Add("ComVisible", comvisible.ToString())

        ' These attributes are appended before placeholder replacement, so the %ProjectName%
        ' inside them is filled in too.
        If Me.IsComPlusApplication Then
            'Attributes to support COM+ applications
            infoText &= OutputCode.FormatCode("§n' Attributes to support COM+ applications§n<Assembly: ApplicationName(""%ProjectName%"")>§n§n<Assembly: ApplicationActivation(ActivationOption.Server)>§n")
        End If

        'Post-processing. Insert Imports or add Attributes if needed.
        infoText = TranslateHelpers.ReplacePlaceholders(infoText, dict)

        'Add pragma "Addattributes" result
        For Each pragma As VBPragma In Me.Symbol.Pragmas
            If pragma.Name = "addattribute" Then
                Dim pText As String = pragma.Text
                'Add characters "<" & ">" if needed
                If Not pText.StartsWithChar("<"c) Then
                    pText = "<" & pText
                End If
                If Not pText.EndsWithChar(">"c) Then
                    pText &= ">"
                End If
                'Add text "Assembly:" if needed
                If Not Regex.IsMatch(pText, "^<\s*Assembly:", RegexOptions.IgnoreCase) Then
                    'Add Assembly identifier
                    pText = "<Assembly: " & pText.Substring(1)
                End If
                infoText = infoText & vbCrLf & pText
            End If
        Next

        Return TranslateHelpers.PostProcessCode(infoText, Me.Symbol, True, False)
    End Function

#Region "PROJECT FILE GENERATION"
    ''' <summary>
    ''' Builds the .vbproj text from the template: placeholders first, then items, assembly
    ''' references, imports, project and COM references and data files, each spliced over its "****"
    ''' marker. It relies on the items having been converted already, and it resets _assemblyNames
    ''' before any reference is emitted.
    ''' </summary>
    Friend Function GenerateProjectFile() As String

        ' reset the list of included assemblies
        Me._assemblyNames = New List(Of String)

        ' The indirect reference scan has to finish before the assemblies are listed, because it
        ' may add entries to _referencedAssemblies and ProjectReferences.
        Dim pragma As VBPragma = Me.Symbol.SearchPragma("enableappframework")

        ' load indirect references
        EnsureIndirectAssemblyReferences()

        ' get the project template text, and replace placeholders in this text
        Dim projectText As String = ResourceUtils.GetManifestResourceFile("Project.vbproj.xml")
        Dim frameworkVersion As String = TranslateHelpers.GetFrameworkVersion(TranslateHelpers.GlobalTargetFramework)
        Dim placeHolders As New Dictionary(Of String, String)

        placeHolders.Add("ProjectName", Me.NetName)
        placeHolders.Add("AssemblyName", Me.AssemblyName)
        placeHolders.Add("ProjectGuid", Me.Guid)
        placeHolders.Add("TargetFramework", frameworkVersion)
        placeHolders.Add("MyType", "WindowsForms")
        placeHolders.Add("OutputType", "WinExe")
        placeHolders.Add("StartUpObject", Me.NetName & "." & Me.GetStartupObject())
        placeHolders.Add("SccSettings", Me._sccSettings)
        ' Any recorded COM class info from the compatibility analysis turns on COM interop
        ' registration.
        placeHolders.Add("ComInterop", If(Me.MustPreserveCompatibility(), "True", "False"))
        placeHolders.Add("StartArguments", TranslateHelpers.XmlEncode(GetProperty("Command32", String.Empty)))
        'Signing code
        Dim signAsm As String = String.Empty
        Dim includeAsmKeyFile As String = String.Empty
        Dim delaySign As Boolean = False
        Dim keyFile As String = GetAssemblyKeyFile(delaySign, True)
        If keyFile.Length > 0 Then
            signAsm = OutputCode.FormatCode("      <SignAssembly>true</SignAssembly>§n      <AssemblyOriginatorKeyFile>§0</AssemblyOriginatorKeyFile>", Path.GetFileName(keyFile))
            If delaySign Then
                signAsm &= OutputCode.FormatCode("§n   <DelaySign>true</DelaySign>§n")
            End If
            includeAsmKeyFile = OutputCode.FormatCode("      <None Include=""§0"" />", Path.GetFileName(keyFile))
        End If
        placeHolders.Add("SignAssembly", signAsm)
        placeHolders.Add("IncludeAssemblyKeyFile", includeAsmKeyFile)

        ' Colons in CondComp become commas and WIN32 is always added: "DEBUG = 1 : X = 0" gives
        ' "DEBUG = 1 , X = 0, WIN32=True".
        Dim constants As String = GetProperty("CondComp", String.Empty).Replace(":"c, ","c)
        constants &= If(constants.Length > 1, ", WIN32=True", "WIN32=True")
        placeHolders.Add("DefineConstants", constants)

        ' Adjust the project type and startup object
        If Me.RenderAsDll Then
            placeHolders("OutputType") = "Library"
            placeHolders("StartUpObject") = String.Empty
        ElseIf pragma IsNot Nothing Then
            placeHolders("StartUpObject") = Me.NetName & ".My.MyApplication"
        ElseIf Me.UsesSubMain Then
            placeHolders("StartUpObject") = "Sub Main"
            placeHolders("MyType") = "WindowsFormsWithCustomSubMain"
        End If

        'Delete app.config file in project.
        'Disable software using app.config if Framework version is < 4.0
        If Me.GenerateAppConfigFile() = String.Empty Then
            ' With no app.config generated, its None item and the white space after it are removed
            ' from the template.
            projectText = Regex.Replace(projectText, "<None Include=""app.config"" />\s+", String.Empty)
        End If
        projectText = TranslateHelpers.ReplacePlaceholders(projectText, placeHolders)

        ' now add all files 
        Dim sbItems As New StringBuilder(), sbResources As New StringBuilder()
        CreateProjectItems(sbItems, sbResources)
        projectText = projectText.Replace( _
            "<Compile Include=""****""/>", sbItems.ToString()).Replace( _
            "<EmbeddedResource Include=""****""/>", sbResources.ToString())

        ' now add all assembly references (both VBLibrary and project references)
        Dim sb As New StringBuilder, sbImports As New StringBuilder
        Dim referencedAssemblies As New List(Of String), importedAssemblies As New List(Of String)

        ' always add a reference to VBLibrary and possibly to Microsoft.VisualBasic.Compatibility.Data
        For Each asm As Assembly In Me._referencedAssemblies
            ' Assemblies named by addreference are forced through; any assembly carrying a
            ' VB6SupportLibrary root namespace also gets one project-level Import, added once.
            Dim forceAdd As Boolean = Me._explicitlyReferencedAssemblies.Contains(asm)
            AppendAssemblyReference(sb, asm, referencedAssemblies, forceAdd)
            ' define reference to VB Support Library (if not added already)
            Dim supportLibAttr As VBLibrary.VB6SupportLibraryAttribute = Functions.GetCustomAttribute(Of VBLibrary.VB6SupportLibraryAttribute)(asm)
            If supportLibAttr IsNot Nothing AndAlso Not String.IsNullOrEmpty(supportLibAttr.RootNamespace) AndAlso Not importedAssemblies.Contains(supportLibAttr.RootNamespace) Then
                importedAssemblies.Add(supportLibAttr.RootNamespace)
                OutputCode.AppendCode(sbImports, "<Import Include=""§0""/>§n", supportLibAttr.RootNamespace)
            End If
        Next
        'Add Reference to System.EnterpriseServices
        If Me.IsComPlusApplication Then
            OutputCode.AppendCode(sb, "<Reference Include=""System.EnterpriseServices""/>§n")
            OutputCode.AppendCode(sbImports, "<Import Include=""System.EnterpriseServices""/>§n")
        End If

        ' Namespaces from addimports are imported at project level only when their flag is False
        ' and they were not imported already.
        For Each projectNamespace As KeyValuePair(Of String, Boolean) In ImportedNamespaces
            Dim nsName As String = projectNamespace.Key
            If Not importedAssemblies.Contains(nsName) AndAlso Not projectNamespace.Value Then
                importedAssemblies.Add(nsName)
                OutputCode.AppendCode(sbImports, "<Import Include=""§0""/>§n", nsName)
            End If
        Next

        projectText = projectText.Replace("<Reference Include=""****""/>", sb.ToString) _
                                 .Replace("<Import Include=""****""/>", sbImports.ToString())

        ' now add all project and COM references
        sb = New StringBuilder
        Dim sbIDE As New StringBuilder
        ' Project references become ProjectReference elements. References without a .NET
        ' equivalent either point to assemblies of known COM type libraries or become COMReference
        ' elements. References that have a .NET equivalent add nothing here.
        For Each projRef As VBProjectReference In Me.ProjectReferences
            ' "primary" tells the build to use an existing primary interop assembly; "tlbimp" asks
            ' it to generate one.
            Dim wrapperTool As String = If(projRef.PIADisplayName.Length > 0, "primary", "tlbimp")

            If projRef.ReferencedProject IsNot Nothing Then
                ' generate a true project reference
                Dim relPath As String = TranslateHelpers.GetRelativePath(projRef.ReferencedProject.OutputProjectFile, OutputPath)
                OutputCode.AppendCode(sb, "<ProjectReference Include=""§0""><Project>{§1}</Project><Name>§2</Name></ProjectReference>§n",
                                       relPath, projRef.ReferencedProject.Guid, projRef.ReferencedProject.NetName)
            ElseIf Not projRef.HasNetEquivalent() Then
                ' this is an external library (either a COM typelib or an external VB UDC)
                If TranslateHelpers.ReferencedCOMTypeLibs.ContainsKey(projRef.Name) Then
                    ' Known type libraries: if the index lacks the library, the reference's own
                    ' interop assembly is used; if it is a PIA, the shared assembly is loaded by
                    ' name; otherwise every file in the library's folder is referenced.
                    Dim libInfo As TypeLibInfo = TypeLibIndex.SearchByName(projRef.Name)
                    If libInfo Is Nothing Then
                        If VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()

                        If projRef.InteropAssembly IsNot Nothing Then
                            AppendAssemblyReference(sb, projRef.InteropAssembly, referencedAssemblies, False)
                        End If
                    Else
                        If libInfo.IsPIA Then
                            'Reference shared PIA assembly
                            Dim libAssembly As Assembly = VBLibrary.AssemblyLoader.Load(TranslateHelpers.ReferencedCOMTypeLibs.Item(projRef.Name), False)
                            AppendAssemblyReference(sb, libAssembly, referencedAssemblies, False)
                        Else
                            'Reference all assemblies in directory
                            For Each asmFile As String In Directory.GetFiles(libInfo.GetFolderName())
                                Dim libAssembly As Assembly = VBLibrary.AssemblyLoader.LoadFile(asmFile, False, False)
                                AppendAssemblyReference(sb, libAssembly, referencedAssemblies, False)
                            Next
                        End If
                    End If
                Else
                    OutputCode.AppendCode(sbIDE, "<COMReference Include=""§0""><Guid>{§1}</Guid><VersionMajor>§2</VersionMajor><VersionMinor>§3</VersionMinor><Lcid>§4</Lcid><WrapperTool>§5</WrapperTool><Isolated>False</Isolated></COMReference>§n",
                                           projRef.Name, projRef.Guid.ToString(), projRef.MaxVersion, projRef.MinVersion,
                                           projRef.Lcid, wrapperTool)
                End If
            End If
        Next
        projectText = projectText.Replace("<ProjectReference Include=""****""/>", sb.ToString). _
                                  Replace("<COMReference Include=""****""/>", sbIDE.ToString)

        'Add DataFiles to new project
        Dim sbContent As New StringBuilder()

        ' Data files are copied to the output on build; the ItemGroup wrapper is added only when
        ' there is at least one file, so the marker is removed cleanly otherwise.
        For Each dataFile As String In Me._dataFiles
            OutputCode.AppendCode(sbContent, "<Content Include=""§0""><CopyToOutputDirectory>PreserveNewest</CopyToOutputDirectory></Content>§n", dataFile)
        Next

        If sbContent.Length > 0 Then
            sbContent.Insert(0, vbTab & "<ItemGroup>")
            sbContent.Append(vbTab & "</ItemGroup>")
        End If
        projectText = projectText.Replace("<ItemGroup>****</ItemGroup>", sbContent.ToString())

        ' add value to RootNamespace and AssemblyName properties
        projectText = TranslateHelpers.PostProcessCode(projectText, Me.Symbol, True, False)
        ' The final text is post-processed with the project symbol and reformatted as XML before
        ' it is returned.
        Return Functions.FormatXml(projectText)
    End Function
#End Region

#Region "RESOURCES GENERATION"
    ''' <summary>
    ''' Without a project .res file the template is returned. Otherwise ResGen generates a strongly
    ''' typed resource class from the temporary .resx. Its source is read back, then patched to a
    ''' module that uses the project name and the fixed resource names.
    ''' </summary>
    Private Function GenerateResourcesDesigner() As String
        ' see if there is a Resources.designer.vb file
        If String.IsNullOrEmpty(Me._resourceFileName) Then
            Return ResourceUtils.GetManifestResourceFile("Resources.Designer.vb")
        End If

        ' The result is not used; the call only makes sure the temporary .resx exists. Because
        ' _resourceFileText is cached, this depends on the files that Convert's earlier call left
        ' in the current directory.
        GenerateResourcesResx()
        ' to generate the .designer file, use ResGen.exe
        Solution.LogInfo(My.Resources.Resources.GeneratingDesignerFile)
        ' the output file of ResGen doesn't seem to have to be in the out folder
        TranslateHelpers.FileDelete("My.Resources.Resources.resources")
        TranslateHelpers.FileDelete("My.Resources.Resources.vb")
        ' create a temp file with namespace My.Resources
        Dim args As String = _
            OutputCode.FormatString("/str:vb,My.Resources,Resources §0 §1", TranslateHelpers.EmbedInQuotes(TEMP_RESX_FILE, False), TranslateHelpers.EmbedInQuotes("My.Resources.Resources.resources", False))
        ' A missing ResGen only logs an error; the designer text becomes empty and conversion
        ' continues.
        Dim commandFile As String = TranslateHelpers.FindFrameworkUtility("ResGen.exe")
        If commandFile.Length = 0 Then
            Solution.LogException(ParserMessageCategory.ResourceError, My.Resources.Resources.ToolResGenNotFound)
            If VB6SpecialMethods.ConditionalBreak(0) Then Debugger.Break()
            Return String.Empty
        Else
            Dim output As String = Nothing
            Dim exitCode As Integer = ParseHelpers.RunExecutable(commandFile, args, output)
            ' The temporary .resx files are deleted as soon as ResGen has run, whether it
            ' succeeded or not, so a second run needs a fresh conversion.
            TranslateHelpers.FilesDelete(TEMP_RESX_PATTERN)
            ' Integer.MinValue is the value RunExecutable returns when the process could not
            ' start, which is told apart from a normal non-zero exit code.
            If exitCode = Integer.MinValue Then
                ' the process didn't start successfully. This is usually due
                ' to a missing MSVCR90.dll under 64-bit systems
                Solution.LogException(ParserMessageCategory.ResourceError, My.Resources.Resources.ToolResGenInvalid)
                If VB6SpecialMethods.ConditionalBreak(0) Then Debugger.Break()
                Return String.Empty
            End If
            ' stop if its execution failed
            If exitCode <> 0 Then
                Solution.LogException(ParserMessageCategory.ResourceError, My.Resources.Resources.ErrorGeneratingDesignerFile)
                If VB6SpecialMethods.ConditionalBreak(0) Then Debugger.Break()
                Return String.Empty
            End If
            ' The .resx data names were rewritten by ResourceName_Replace, so step 4 applies the
            ' same rewrite to the GetObject arguments to keep the two in step.
            Dim designerText As String = ParseHelpers.ReadTextFile("My.Resources.Resources.vb", False)
            TranslateHelpers.FileDelete("My.Resources.Resources.resources")
            TranslateHelpers.FileDelete("My.Resources.Resources.vb")

            ' apply some fixes to designer text
            ' 1. convert Class to Module
            designerText = Regex.Replace(designerText, "(?<=Friend |End )Class\b", "Module")

            ' 2. remove the Shared modifiers and the SuppressMessageAttribute block
            designerText = Regex.Replace(designerText, "(?<=Private |Friend )Shared\b ", String.Empty)
            ' Removes the SuppressMessage attribute together with the three lines after it and the
            ' End Sub that closes that block.
            designerText = Regex.Replace(designerText, _
                "<Global\.System\.Diagnostics\.CodeAnalysis\.SuppressMessageAttribute.+\r\n.+\r\n.+\r\n.+?End Sub\r\n", String.Empty)

            ' 3. replace My.Resources with the project name in the resource manager
            designerText = Regex.Replace(designerText, "(?<=New Global.System.Resources.ResourceManager\("")My\.Resources", Me.NetName)

            ' 4. fix the resource names
            designerText = Regex.Replace(designerText, "(?<=ResourceManager.GetObject\("").+?(?=""\s*,)", AddressOf ResourceName_Replace)

            ' return the resulting code
            Return designerText
        End If
    End Function

    ' this function should be called after ParserProject(), as it needs information about formRefers
    Private Function GenerateResourcesResx() As String
        ' Converts the project .res file to .resx text once and caches it; localized outputs are
        ' stored separately in _localizedResourceFiles. On a conversion failure it returns an
        ' empty string and leaves the cache empty, so a later call tries again.
        If String.IsNullOrEmpty(Me._resourceFileName) Then
            Return ResourceUtils.GetManifestResourceFile("Resources.resx.xml")
        End If

        ' evaluate the _resourceFileText member
        If Me._resourceFileText Is Nothing Then
            ' use ResGen to convert the main .res file
            Solution.LogInfo(My.Resources.Resources.ConvertingResFile, Me._resourceFileName)
            TranslateHelpers.FilesDelete(TEMP_RESX_PATTERN)
            ' Old temporary files are removed first, so the directory scan below sees only the
            ' outputs of this conversion.
            If Not ResToResX.Convert(Me._resourceFileName, TEMP_RESX_FILE) Then
                Solution.LogException(ParserMessageCategory.ResourceError, My.Resources.Resources.ErrorConvertingResFile, Me._resourceFileName)
                If VB6SpecialMethods.ConditionalBreak(0) Then Debugger.Break()
                Return String.Empty
            End If
            ' do some further processing on the .resx file(s), such as fixing resource names
            For Each fullResName As String In Directory.GetFiles(Directory.GetCurrentDirectory(), TEMP_RESX_PATTERN)
                ' apply fixes
                Dim resText As String = Regex.Replace(ParseHelpers.ReadTextFile(fullResName, False), "(?<=<data name="").+?(?=""\s+)", AddressOf ResourceName_Replace)

                ' Every data name is sanitized with ResourceName_Replace, so names match what the
                ' designer fixes expect.
                Dim resFileName As String = Path.GetFileName(fullResName)
                If resFileName = TEMP_RESX_FILE Then
                    ' this is the 'main' resource file
                    Me._resourceFileText = resText
                Else
                    ' Localized files take their output name from the temporary one: _temp.it.resx
                    ' becomes Resources.it.resx.
                    Dim locResFileName As String = resFileName.Replace("_temp", "Resources")
                    Me._localizedResourceFiles.Add(locResFileName, resText)
                End If
            Next
        End If
        Return Me._resourceFileText
    End Function
#End Region

#Region "SETTINGS AND SPECIAL CLASSES FILE GENERATION"
    ''' <summary>
    ''' Settings.Designer.vb needs only the project name filled in before post-processing.
    ''' </summary>
    Private Function GenerateSettingsDesigner() As String
        Dim settingsText As String = ResourceUtils.GetManifestResourceFile("Settings.Designer.vb")
        Dim dict As New Dictionary(Of String, String)
        ' add parameters
        dict.Add("ProjectName", NetName)
        ' post-process Settings.Designer
        Return TranslateHelpers.PostProcessCode(TranslateHelpers.ReplacePlaceholders(settingsText, dict), Me.Symbol, True, False)
    End Function

    Private Function GenerateSettingsSettings() As String
        Dim settingsText As String = ResourceUtils.GetManifestResourceFile("Settings.settings.xml")
        ' post-process Settings.settings
        Return TranslateHelpers.PostProcessCode(settingsText, Me.Symbol, True, False)
    End Function

    ''' <summary>
    ''' Builds VisualBasic6.Support.vb from its template: the printer suffix, the Sub Main call for
    ''' DLLs, default instances of global classes and data environments, and one type for each
    ''' fixed-length string size. Empty regions are removed and the global warnings are placed at
    ''' the top.
    ''' </summary>
    Private Function GenerateVisualBasic6Support() As String
        Dim support As String = ResourceUtils.GetManifestResourceFile("VisualBasic6.Support.vb")

        ' used in many templates
        Dim dict As New Dictionary(Of String, String)

        Dim PrinterSuffix As String = String.Empty

        For Each netAssem As Assembly In Me._referencedAssemblies
            ' A PowerPacks reference switches printer support to the variant with the "PP" suffix.
            If netAssem.FullName.Contains("Microsoft.VisualBasic.PowerPacks.Vs") Then
                PrinterSuffix = "PP"
                Exit For
            End If
        Next
        dict.Add("PrinterSuffix", PrinterSuffix)

        Dim ensureComponentInitialization As String = String.Empty
        ' DLLs that start from Sub Main get a Call Main() line, so their initialization still runs
        ' when a class of the project is first used.
        If Me.RenderAsDll AndAlso Me.UsesSubMain Then
            ensureComponentInitialization = OutputCode.FormatCode("§t' Ensure that the Sub Main is invoked (only once) just before using any class in this project§n§n" &
                                                                   "#If _MyType = ""WindowsForms"" Or _MyType = ""WebControl"" Then§n" &
                                                                   "§t§tCall Main()§n#End If§n")
        End If
        dict.Add("EnsureComponentInitialization", ensureComponentInitialization)

        ' generate definitions for global classes partial instances
        Dim sb As New StringBuilder
        If Me.GlobalClasses.Values.Count > 0 Then
            OutputCode.AppendCode(sb, "§t' Default instances of global classes used by this project§n")
            ' Each global class gets a lazily created default instance property: for NetName Cfg
            ' and type Lib1.Config, m_Cfg is created on first access to Cfg.
            For Each symb As VBSymbol In Me.GlobalClasses.Values
                Dim typeName As String = OutputCode.FormatCode("§0.§1", symb.TypeSymbol.Parent.NetName, symb.TypeSymbol.NetName)
                Dim refType As Type = TryCast(symb.TypeSymbol.Value, Type)
                If refType IsNot Nothing Then
                    ' For reflected types, nested type names use '+' in FullName, which is
                    ' replaced by '.'; a VB6Translate MemberName overrides the name altogether.
                    typeName = refType.FullName.Replace("+"c, "."c)
                    Dim translateAttr As VBLibrary.VB6TranslateAttribute = Functions.GetCustomAttribute(Of VBLibrary.VB6TranslateAttribute)(refType)
                    If translateAttr IsNot Nothing AndAlso Not String.IsNullOrEmpty(translateAttr.MemberName) Then
                        typeName = translateAttr.MemberName
                    End If
                End If
                OutputCode.AppendCode(sb,
                    "§tPrivate m_§0 As §1§n§n§tPublic ReadOnly Property §0() As §1§n§t§tGet§n§t§t§tIf m_§0 Is Nothing Then m_§0 = New §1()§n" &
                    "§t§t§tReturn m_§0§n§t§tEnd Get§n§tEnd Property§n§n",
                    symb.NetName, typeName)
            Next
        End If
        dict.Add("DefaultGlobalInstances", sb.ToString())

        ' generate definitions for data environments partial instances
        sb = New StringBuilder()
        If Me.DataEnvironmentInstances.Count > 0 Then
            OutputCode.AppendCode(sb, "' Default instances of DataEnvironment classes used by this project§n")
            For Each symb As VBSymbol In Me.DataEnvironmentInstances.Values
                Dim basename As String = symb.NetName
                ' The code relies on each data environment NetName containing "_DefInstance":
                ' DataEnv1_DefInstance gives the base name DataEnv1.
                basename = basename.Substring(0, basename.LastIndexOf("_DefInstance"))
                OutputCode.AppendCode(sb,
                    "§tPublic ReadOnly Property §0_DefInstance() As §0§n§t§tGet§n" &
                    "§t§tReturn §0.DefInstance§n§t§tEnd Get§n§tEnd Property§n§n",
                    basename)
            Next
        End If
        dict.Add("DataEnvironments", sb.ToString())

        'Output Fixed length string classes
        sb = New StringBuilder()
        If Me.FixedLengthStringSizes.Count > 0 Then
            ' The FixedStringsAsStructures option picks Structure instead of Class; only the class
            ' form gets an initializer that pre-fills the buffer.
            Dim keywordType As String = If(Not Me.Symbol.GetOption("FixedStringsAsStructures"), "Class", "Structure")
            Dim assignValue As String = If(Not Me.Symbol.GetOption("FixedStringsAsStructures"), "= VB6FixedString.GetEmptyBuffer(BUFFERSIZE)", String.Empty)
            OutputCode.AppendCode(sb, "' List of fixed-length string types§n§n")
            ' Each recorded size produces a type named by that size: "20" gives VB6FixedString_20
            ' with a 20-character marshaled buffer whose setter truncates longer values.
            For Each fixedLenString As String In Me.FixedLengthStringSizes
                OutputCode.AppendCode(sb,
                                      "<StructLayout(LayoutKind.Sequential)>§n" &
                                      "Public §1 VB6FixedString_§0§n" &
                                      "§tImplements IVB6FixedString, ICloneable§n" &
                                      "§tPrivate Const BUFFERSIZE As Integer = §0§n" &
                                      "§t<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=BUFFERSIZE)> _§n" &
                                      "§tPrivate Buffer As String §2§n§n" &
                                      "§tPublic Property Value As String Implements IVB6FixedString.Value§n" &
                                      "§t§tGet§n" &
                                      "§t§t§tReturn VB6FixedString.Truncate(Buffer, BUFFERSIZE, ControlChars.NullChar)§n" &
                                      "§t§tEnd Get§n" &
                                      "§t§tSet(value As String)§n" &
                                      "§t§t§tBuffer = VB6FixedString.Truncate(value, BUFFERSIZE)§n" &
                                      "§t§tEnd Set§n" &
                                      "§tEnd Property§n" &
                                      "§tPublic Function Clone() As VB6FixedString_§0§n" &
                                      "§t§tDim copy As New VB6FixedString_§0()§n" &
                                      "§t§tcopy.Value = Value§n" &
                                      "§t§tReturn copy§n" &
                                      "§tEnd Function§n" &
                                      "§tPrivate Function Clone_() As Object Implements ICloneable.Clone§n" &
                                      "§t§tReturn Clone()§n" &
                                      "§tEnd Function§n" &
                                      "End §1§n§n", fixedLenString, keywordType, assignValue)
            Next
        End If
        dict.Add("FixedLengthStringTypes", sb.ToString())

        ' next line is to allow newlines in passed text
        support = TranslateHelpers.ReplacePlaceholders(support, dict)

        If Symbol.GetChangeVariantToVB6VariantPragma() IsNot Nothing Then
            support = support & ResourceUtils.GetManifestResourceFile("VisualBasic6.Support.VB6Variant.vb")
        End If

        'Post process support file
        support = Regex.Replace(support, "#Region "".+?""\s+#End Region[ \t]*\r\n", String.Empty)
        'Remove double empty lines
        support = Regex.Replace(support, "([ \t]*\r\n){2,}", vbCrLf & vbCrLf)
        'Add Global Warnings
        support = GetGlobalWarnings() & support
        'Translate attributes
        Return TranslateHelpers.PostProcessCode(support, Symbol, True, False)
    End Function

    Private Function GetAssemblyKeyFile(Optional ByRef delaySign As Boolean = False, Optional ByVal logErrors As Boolean = False) As String
        Dim pragma As VBPragma = Me.Symbol.SearchPragma("assemblykeyfile")
        If pragma Is Nothing Then
            Return String.Empty
        End If
        Dim DelaySignString As String = pragma.Arguments(1)
        Boolean.TryParse(DelaySignString, delaySign)
        Dim keyFile As String = pragma.Arguments(0)
        'do some checks on the file being referenced
        If Not Path.IsPathRooted(keyFile) Then
            Solution.LogException(ParserMessageCategory.PragmaError, My.Resources.Resources.PragmaInvalidAssemblyKeyFilePath, keyFile)
            Return String.Empty
        End If
        If Not File.Exists(keyFile) Then
            Solution.LogException(ParserMessageCategory.PragmaError, My.Resources.Resources.PragmaAssemblyKeyFileNotFound, keyFile)
            Return String.Empty
        End If
        Return keyFile
    End Function

#End Region

    ''' <summary>
    ''' Collects project-wide warnings: unconverted designers, localized resource files, references
    ''' to temporary PIAs and unused type library references. It returns an empty string when there
    ''' are none.
    ''' </summary>
    Private Function GetGlobalWarnings() As String
        Dim sb As New StringBuilder
        For Each designerFile As String In Me._designers
            Dim designerGuid As String = Nothing
            Dim projItemName As String = ParseHelpers.GetProjectItemName(designerFile, designerGuid)
            sb.Append(VBWarning.GetRemarkText(Me.Symbol, VB6WarningID.DesignerFileFound, 0, projItemName, designerFile))
        Next

        For Each locResourceFileName As String In Me._localizedResourceFiles.Keys
            sb.Append(VBWarning.GetRemarkText(Me.Symbol, VB6WarningID.ManyResourceFilesFound, 0, locResourceFileName))
        Next

        For Each projRef As VBProjectReference In Me.ProjectReferences
            Dim interopAsm As Assembly = projRef.InteropAssembly
            ' A type library reference whose interop assembly carries ImportedFromTypeLib is
            ' reported as using a temporary PIA.
            If projRef.Kind = ProjectReferenceKind.TypeLib AndAlso Functions.GetCustomAttribute(Of ImportedFromTypeLibAttribute)(interopAsm) IsNot Nothing Then
                sb.Append(VBWarning.GetRemarkText(Me.Symbol, VB6WarningID.ReferenceToTempPIA, 0, projRef.Name))
            End If
        Next

        'Warning for all References that are not used (Don't remove reference)
        For Each projRef As VBProjectReference In Me.ProjectReferences
            ' Unused type library references are only reported; they stay in the generated
            ' project.
            If projRef.Kind = ProjectReferenceKind.TypeLib AndAlso Not projRef.Symbol.TestModifiers(SymbolModifiers.Referenced) Then
                sb.Append(VBWarning.GetRemarkText(Me.Symbol, VB6WarningID.UnusedReference, 0, projRef.Name))
            End If
        Next

        If sb.Length > 0 Then
            ' Warnings are wrapped in a region with a fixed title only when at least one was
            ' written.
            sb = New StringBuilder(TranslateHelpers.GenerateRegion("Avisos gerais de conversão", sb.ToString()))
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Resolves an item path against the project folder and normalizes it: "..\shared\a.bas" from
    ''' C:\p\app.vbp gives C:\p\shared\a.bas.
    ''' </summary>
    Private Function GetItemPath(ByVal itemFileName As String) As String
        Dim dirName As String = Path.GetDirectoryName(Me.FileName)
        Return Path.GetFullPath(ParseHelpers.CombinePath(dirName, itemFileName))
    End Function

    ''' <summary>
    ''' Compares names with Functions.EqualStrings; the first matching item in list order is
    ''' returned.
    ''' </summary>
    Public Function GetProjectItemByName(ByVal name As String) As VBProjectItem
        For Each item As VBProjectItem In Me.ProjectItems
            If Functions.EqualStrings(item.Name, name) Then
                Return item
            End If
        Next
        ' not found
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the reference whose interop assembly is the same object as the type's assembly; other
    ''' assemblies and a null type give Nothing.
    ''' </summary>
    Public Function GetProjectReferenceFromType(ByVal type As Type) As VBProjectReference
        'Only work with assemblies from COM to Interop dlls
        If type IsNot Nothing Then
            For Each pr As VBProjectReference In Me.ProjectReferences
                If pr.InteropAssembly Is type.Assembly Then
                    Return pr
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' A missing property returns defaultValue; only a Nothing default turns the miss into an
    ''' exception, which Parse uses to require a Name.
    ''' </summary>
    Public Function GetProperty(ByVal propertyName As String, Optional ByVal defaultValue As String = "") As String
        Dim retValue As String = Nothing
        If Me._properties.TryGetValue(propertyName, retValue) Then
            Return retValue
        ElseIf defaultValue IsNot Nothing Then
            Return defaultValue
        Else
            Throw New Exception("Property " & propertyName & " not found")
        End If
    End Function

    ''' <summary>
    ''' Returns the item's .NET name after renaming when an item with that name exists, otherwise
    ''' the name unchanged.
    ''' </summary>
    Private Function GetRenamedProjectItemName(ByVal prjItemName As String) As String
        Dim prjItem As VBProjectItem = GetProjectItemByName(prjItemName)
        ' return outcome
        Return If(prjItem Is Nothing, prjItemName, prjItem.Symbol.NetName)
    End Function

    Private Function GetStartupObject() As String
        Return GetRenamedProjectItemName(StartupObject)
    End Function

    ''' <summary>
    ''' Merges each item's warning groups by key, appending in item order, so one key gathers the
    ''' warnings from all items.
    ''' </summary>
    Public Function GetWarningGroups(Optional ByVal filter As WarningKind = WarningKind.All) As Dictionary(Of String, List(Of VBWarning))
        Dim dict As New Dictionary(Of String, List(Of VBWarning))

        For Each pItem As VBProjectItem In Me.ProjectItems
            For Each de As KeyValuePair(Of String, List(Of VBWarning)) In pItem.GetWarningGroups(filter)
                Dim warningList As List(Of VBWarning) = Nothing
                If Not dict.TryGetValue(de.Key, warningList) Then
                    warningList = New List(Of VBWarning)
                    dict.Add(de.Key, warningList)
                End If
                warningList.AddRange(de.Value)
            Next
        Next
        Return dict
    End Function

    ''' <summary>
    ''' Concatenates every item's warnings in item order.
    ''' </summary>
    Public Function GetWarnings(Optional ByVal filter As WarningKind = WarningKind.All) As VBWarning()
        Dim warnings As New List(Of VBWarning)

        For Each pItem As VBProjectItem In Me.ProjectItems
            warnings.AddRange(pItem.GetWarnings(filter))
        Next

        Return warnings.ToArray()
    End Function

    ''' <summary>
    ''' Adds tracing to the project text: items get trace code. If isFirst is still True after the
    ''' items, a trace module file is created and registered. A reference to the trace library is
    ''' then added. The changes stay in FileText until SaveSourceFile writes them.
    ''' </summary>
    Public Sub InsertTraceCode()
        ' force resolving type libraries (which will update ProjectReferences)
        Me.CreateReferenceSymbols()
        ' files 
        Dim isFirst As Boolean = True
        For Each item As VBProjectItem In Me.ProjectItems
            item.InsertTraceCode(isFirst)
        Next
        ' The module is created only when the item loop leaves isFirst True.
        If isFirst Then
            ' generate the trace module file, and set its properties
            Dim traceModFile As String = Path.Combine(Me.FilePath, "VBMigrationTool_AppTrace.bas")
            Dim moduleText As String = _
                OutputCode.FormatCode("Attribute VB_Name = ""§0""§nPublic AppTrace As New VB6AppTrace§n", MODULE_NAME)
            File.WriteAllText(traceModFile, moduleText)

            ' add the New Module directive before the first form, class or user control
            Dim classFormMatch As Match = Regex.Match(FileText, "\b(Form|Class|UserControl)=", RegexOptions.IgnoreCase)
            ' The Module line is inserted just before the first Form=, Class= or UserControl=
            ' line; if none exists the project text is left without it, though the item is still
            ' added.
            If classFormMatch.Success Then
                FileText = FileText.Insert(classFormMatch.Index, _
                    OutputCode.FormatCode("Module=§0; §0.bas§n", MODULE_NAME))
            End If

            Dim traceModItem As New VBProjectItem(traceModFile, ProjectItemKind.Module, Me)
            traceModItem.Name = MODULE_NAME
            ProjectItems.Add(traceModItem)
        End If

        ' add reference to the trace DLL
        If FileText.Contains(TRACE_GUID) Then
            ' Text that already contains the trace library GUID is treated as already referencing
            ' it, so the reference line is not added twice.
            Return
        End If

        Dim refText As String = OutputCode.FormatCode("Reference=*\G{§0}#1.0#0#C:\Program Files\VB Migration Tool\VB6TraceLib.dll#VB6TraceLib§n", TRACE_GUID)
        ' add to the project file; try to add after version information in the IDE area of project file, 
        ' otherwise before the (first) Reference entry
        Dim refMatch As Match = Regex.Match(FileText, "\bType=\w+\r\n")
        ' The reference goes right after the Type= line. Failing that it goes before the first
        ' Reference=* entry; if that entry is at position 0 or missing, nothing is inserted.
        If refMatch.Success Then
            FileText = FileText.Insert(refMatch.Index + refMatch.Length, refText)
        Else
            Dim pos As Integer = FileText.IndexOf("Reference=*")
            If pos > 0 Then
                FileText = FileText.Insert(pos, refText)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The compiled output is up to date only if it exists and is at least as new as the project
    ''' file, every item file, each item's own resource file and the project resource file.
    ''' </summary>
    Public Function IsUpToDate() As Boolean
        ' check whether the .exe file exists
        Dim exeFileName As String = OutputExeFile
        If exeFileName Is Nothing OrElse Not File.Exists(exeFileName) Then
            Return False
        End If
        ' check whether the .exe file is older than the .vbp file
        Dim exeDate As DateTime = File.GetLastWriteTime(exeFileName)
        If exeDate < File.GetLastWriteTime(Me.FileName) Then
            Return False
        End If
        ' check whether the .exe file is older than any other constituent file
        For Each prjItem As VBProjectItem In Me.ProjectItems
            If exeDate < File.GetLastWriteTime(prjItem.FileName) Then
                Return False
            End If
            If prjItem.ResourceFileName IsNot Nothing AndAlso _
                exeDate < File.GetLastWriteTime(prjItem.ResourceFileName) Then

                Return False
            End If
        Next
        ' check whether the .exe file is older than the global resource file
        If Not String.IsNullOrEmpty(Me._resourceFileName) AndAlso exeDate < File.GetLastWriteTime(Me._resourceFileName) Then
            Return False
        End If
        ' all tests passed
        Return True
    End Function

    ''' <summary>
    ''' True as soon as AnalyzeCompatibleExecutable recorded at least one COM class.
    ''' </summary>
    Public Function MustPreserveCompatibility() As Boolean
        Return (Me.ComClassInfos IsNot Nothing AndAlso Me.ComClassInfos.Count > 0)
    End Function

    Public Sub Parse()
        ParsePragmaFile()
        ' force References to VBA, VBRUN, VB and stdole
        ProjectReferences.Add(New VBProjectReference(Me, "VBA"))
        ProjectReferences.Add(New VBProjectReference(Me, "VBRUN"))
        ProjectReferences.Add(New VBProjectReference(Me, "VB"))
        ProjectReferences.Add(New VBProjectReference(Me, "stdole"))

        If Me.IsVisualBasic3 Then
            ProjectReferences.Add(New VBProjectReference(Me, "DAO"))
        End If

        ' file names with multiple extensions (e.g. mymodule.bas.otherextension) are not supported
        Dim specialRegex As String = If(IsVisualBasic3,
                                        "^\s*(?<module>.+\\(?<modulename>.+?).bas?)$|" & _
                                             "^\s*(?<module>(?<modulename>.+).bas)$|" & _
                                             "^\s*(?<form>.+\.frm?)$|" & _
                                             "^\s*(?<propname>[^ =]+)\s*=\s*(?<propvalue>.+)$",
                                        "^\s*Reference\s*=\s*\*\\G{(?<refguid>.*?)}#(?<version>.+?)#(?<lcid>.+?)#(?<filename>.+?)#(?<name>.*?)$|" & _
                                             "^\s*(Reference|Object)\s*=\s*\*\\A(?<refproject>.+?)$|" & _
                                             "^\s*Object\s*=\s*{(?<objguid>.*?)}#(?<objversion>.+?)#(?<objlcid>.+?);\s*(?<objname>.*?)$|" & _
                                             "^\s*Form\s*=\s*(?<form>.+)$|" & _
                                             "^\s*Class\s*=\s*(?<classname>.+?)\s*;\s*(?<class>.+)$|" & _
                                             "^\s*Module\s*=\s*(?<modulename>.+?)\s*;\s*(?<module>.+)$|" & _
                                             "^\s*UserControl\s*=\s*(?<usercontrol>.+)$|" & _
                                             "^\s*PropertyPage\s*=\s*(?<propertypage>.+)$|" & _
                                             "^\s*UserDocument\s*=\s*(?<userdocument>.+)$|" & _
                                             "^\s*Designer\s*=\s*(?<designer>.+)$|" & _
                                             "^\s*(?<propname>[^ =]+)\s*=\s*(?<propvalue>.+)$|" & _
                                             "^\s*(?<section>\[.+\])$"
                                        )
        ' Alternatives are tried left to right, so the specific Reference, Object, Form, Class and
        ' Module forms win over the generic Name=Value form that also matches those lines.
        Dim re As New Regex(specialRegex, RegexOptions.IgnoreCase)

        ' code at module-level is never hidden
        Dim moduleText As String = PreProcessCode(Me.FileText, True)
        ' split input code in text lines
        Dim items As New List(Of String)
        ' Lines are split on CRLF or bare LF, and blank lines are dropped.
        For Each row As String In moduleText.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' Blank lines were dropped by the split; a line such as [MS Transaction Server] stops
            ' the scan, so nothing after it is parsed.
            Dim rowMatch As Match = re.Match(row)
            ' skip everything starting from the first section (such as [MS Transaction Server])
            If rowMatch.Groups("section").Success Then Exit For
            items.Add(row)
        Next

        Solution.ProgressSize = items.Count

        ' The lines can be parsed concurrently, so the order of ProjectItems may differ from the
        ' line order in the project file.
        If Not MigrationFixes.SingleThreaded Then
            ' re is a common Regex object that is thread-safe on read-only use (Match method)
            Parallel.ForEach(items, Sub(item) Me.ParseItem(item, re))
        Else
            ' parse all project items
            For Each item As String In items
                Me.ParseItem(item, re)
            Next
        End If

        ' Name is then read with a Nothing default, so a project file without a Name line makes
        ' GetProperty throw.
        Solution.ProgressSize = 0
        ' determine the project Name and Kind, and the filename of the exe
        Me.Name = Me.GetProperty("Name", Nothing)
        Dim projectType As String = Me.GetProperty("Type", "").ToLower()
        ' The Type property decides the kind; without a known value, an ExeName32 that is a DLL
        ' file means ActiveX DLL, one ending in .exe means ActiveX EXE, and anything else means
        ' Exe.
        If projectType = "exe" Then
            Me.Kind = ProjectKind.Exe
        ElseIf projectType = "oledll" Then
            Me.Kind = ProjectKind.ActiveXDll
        ElseIf projectType = "oleexe" Then
            Me.Kind = ProjectKind.ActiveXExe
        ElseIf projectType = "control" Then
            Me.Kind = ProjectKind.Control
        Else
            ' The comparison uses the lower-cased name, so CALC.EXE also counts as .exe.
            Dim exeName32 As String = Me.GetProperty("ExeName32", "").ToLower()
            If Functions.IsDllFile(exeName32) Then
                Me.Kind = ProjectKind.ActiveXDll
            ElseIf exeName32.EndsWith(".exe", StringComparison.Ordinal) Then
                Me.Kind = ProjectKind.ActiveXExe
            Else
                Me.Kind = ProjectKind.Exe
            End If
        End If

        Dim rf32 As String = Me.GetProperty("ResFile32", "")
        ' The resource file path is resolved against the project folder; an empty value leaves
        ' _resourceFileName empty, which later selects the resource templates.
        If rf32.Length > 0 Then Me._resourceFileName = GetItemPath(rf32)

        Me.StartupObject = Me.GetProperty("Startup", "")

        ' create the Symbol for this project
        Me.Symbol = New VBSymbol(Me.Name, Nothing, Nothing, SymbolKind.Project)
        ' The symbol's Value links back to this project, which is how EnsureProjectIsReferenced
        ' finds the owning project from a type symbol.
        Me.Symbol.Value = Me
        'Add Pragmas declared in Project file when pragma file is preparsed
        Me.Symbol.Pragmas.AddRange(Me.PreparsedPragmas)
        ' notify the extender
        ExtenderManager.Notify(OperationType.ProjectParsed, Me.Solution, Me, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Public Sub ParseExpressions()
        For Each pragma As VBPragma In PreparsedPragmas
            ProcessPragma(pragma, False)
        Next

        ' Analyze Binary Compatibility version only in ActiveXDll projects
        AnalyzeCompatibleExecutable()

        ' now parse expressions for all items
        If Not MigrationFixes.SingleThreaded Then
            Parallel.ForEach(Me.ProjectItems, Sub(item) item.ParseExpressions())
        Else
            For Each item As VBProjectItem In Me.ProjectItems
                item.ParseExpressions()
            Next
        End If
        ' notify the extender
        ExtenderManager.Notify(OperationType.ProjectParseExpressionsCompleted, Me.Solution, Me, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Classifies one project line with the shared regex and acts on the first group that matched.
    ''' Each line becomes a reference, an item, a designer entry or a property.
    ''' </summary>
    Private Sub ParseItem(ByVal item As String, ByVal re As Regex)
        Dim itemMatch As Match = re.Match(item)
        Dim prjItem As VBProjectItem = Nothing
        If itemMatch.Groups("refguid").Success Then
            ' this is a reference to a library
            AddLibraryReference(itemMatch)
        ElseIf itemMatch.Groups("refproject").Success Then
            ReferencedProjects.SafeAdd(itemMatch.Groups("refproject").Value)
        ElseIf itemMatch.Groups("objguid").Success Then
            AddControlReference(itemMatch)
        ElseIf itemMatch.Groups("form").Success Then
            ' add this form to the project's list
            prjItem = New VBProjectItem(GetItemPath(itemMatch.Groups("form").Value), ProjectItemKind.Form, Me)
        ElseIf itemMatch.Groups("class").Success Then
            ' add this class to the project's list
            prjItem = New VBProjectItem(GetItemPath(itemMatch.Groups("class").Value), ProjectItemKind.Class, Me)
            ' Class lines look like "Class=CFoo; CFoo.cls": CandidateName is CFoo, and the item
            ' file is CFoo.cls resolved against the project folder.
            prjItem.CandidateName = itemMatch.Groups("classname").Value
        ElseIf itemMatch.Groups("module").Success Then
            ' add this module to the project's list
            prjItem = New VBProjectItem(GetItemPath(itemMatch.Groups("module").Value), ProjectItemKind.Module, Me)
            prjItem.CandidateName = itemMatch.Groups("modulename").Value
            If Me.IsVisualBasic3 Then
                prjItem.Name = prjItem.CandidateName
            End If
        ElseIf itemMatch.Groups("usercontrol").Success Then
            ' add this user control to the project's list
            prjItem = New VBProjectItem(GetItemPath(itemMatch.Groups("usercontrol").Value), ProjectItemKind.UserControl, Me)
        ElseIf itemMatch.Groups("propertypage").Success Then
            ' add this property page to the project's list
            prjItem = New VBProjectItem(GetItemPath(itemMatch.Groups("propertypage").Value), ProjectItemKind.PropertyPage, Me)
        ElseIf itemMatch.Groups("userdocument").Success Then
            ' add this user document to the project's list
            prjItem = New VBProjectItem(GetItemPath(itemMatch.Groups("userdocument").Value), ProjectItemKind.UserDocument, Me)
        ElseIf itemMatch.Groups("designer").Success Then
            ' add this designer file to the project
            Dim designerFile As String = GetItemPath(itemMatch.Groups("designer").Value)
            'the GUID of the "Designer"
            Dim designerGuid As String = Nothing
            ParseHelpers.GetProjectItemName(designerFile, designerGuid)
            ' Designers with this type GUID become data environment items; all others are only
            ' recorded for a warning.
            If designerGuid = "C0E45035-5775-11D0-B388-00A0C9055D8E" Then
                prjItem = New VBProjectItem(designerFile, ProjectItemKind.DataEnvironment, Me)
            Else
                _designers.SafeAdd(designerFile)
            End If
        ElseIf itemMatch.Groups("propname").Success Then
            ' save the "special" properties, properties that matter to postProcessing
            AddProperty(itemMatch)
        End If

        If Not prjItem Is Nothing Then
            ' grab the Name property here if possible
            Dim match2 As Match = Regex.Match(item, "=(?<name>.+?);")
            If match2.Success Then
                prjItem.Name = match2.Groups("name").Value.Trim
            End If
            ' add to the project's item list if not already in it
            ProjectItems.SafeAdd(prjItem)
        End If

        ' show progress
        Solution.ProgressValue += 1
        Solution.AdvanceProgress()
    End Sub

    Private Sub ParsePragmaFile()
        ' reset project parser tables before parsing preinclude pragmas
        TranslateHelpers.ResetTables(False)

        ' Read VBMigrationTool.pragmas file from same dll path for a translated pragma file
        Dim dllPath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
        Dim pragmaFileName As String = ParseHelpers.CombinePath(dllPath, "VBMigrationTool.pragmas")
        Dim preIncludeText As String = ParseHelpers.ReadTextFile(pragmaFileName, False) & vbCrLf

        pragmaFileName = Me.FileName & ".pragmas"
        If Not File.Exists(pragmaFileName) Then
            ' look in the project folder
            pragmaFileName = ParseHelpers.CombinePath(Path.GetDirectoryName(Me.FileName), "VBMigrationTool.pragmas")
        End If
        ' READ preinclude pragmas
        Dim pragmaTxt As New StringBuilder()

        ' read the main pragma file (path: always same as this dll's path)
        pragmaTxt.Append(preIncludeText)

        ' read the project-specific pragma file (path: <this_project_file>.pragmas)
        pragmaTxt.Append(ParseHelpers.ReadTextFile(pragmaFileName, False) & vbCrLf)

        ' expand includes and split in lines
        Dim lines() As String = Regex.Split(ParseHelpers.ProcessIncludePragmas(pragmaTxt.ToString, "preinclude", FilePath), "\r?\n")

        ' parse only pragmas
        VBPragmas.SetPrefix("'##")
        Dim defaultPrefix As String = Nothing
        ' "Form1.frm > Sub Main ==> '##note" gives file Form1.frm and text "Sub Main ==> '##note";
        ' only the text part is stored for ApplyPositionalPragmas.
        Dim positionalRegex As New Regex("^\s*(?<file>.+?)\s*>\s*(?<text>.+?(<==|==>|==).+?)$")
        For Each line As String In lines
            Dim lineMatch As Match = positionalRegex.Match(line)
            If lineMatch.Success Then
                ' handle positional pragmas
                Dim targetFile As String = lineMatch.Groups("file").Value
                Dim textList As List(Of String) = Nothing
                If Not Me._positionalPragmas.TryGetValue(targetFile, textList) Then
                    textList = New List(Of String)
                    Me._positionalPragmas.Add(targetFile, textList)
                End If
                textList.Add(lineMatch.Groups("text").Value)
            ElseIf line.Trim().StartsWith(VBPragmas.Prefix, StringComparison.Ordinal) Then
                Dim pragma As New VBPragma(line.Trim())
                If pragma.IsValid Then
                    ' handle the SetPragmaPrefix pragma
                    Select Case pragma.Name
                        Case "setpragmaprefix"
                            ' set the new prefix, but conserve the beginning apostrophe
                            defaultPrefix = "'" & pragma.Arguments(0)
                        Case "setlanguage"
                            ProcessPragma(pragma, False)
                        ' The assemblies found in the folder are parsed at once; any failure only
                        ' produces a warning.
                        Case "addlibrarypath"
                            Try
                                ' that process will try to load .Net PIA assemblies used for COM interop
                                TranslateHelpers.AddLibraryPathPragmas.Add(pragma)
                                TranslateHelpers.ParseAssembliesInFolders(pragma.Arguments(0), CBool(pragma.Arguments(1)), pragma.Arguments(2))
                            Catch
                                Solution.LogWarning(ParserMessageCategory.PragmaWarning, My.Resources.Resources.PragmaCannotParseAssemblies, pragma.Arguments(0))
                            End Try
                        Case "importtypelib"
                            ' Keyed by lower-case file name; a second importtypelib for the same
                            ' file with a different second argument is ignored apart from a
                            ' warning.
                            Dim libFileName As String = Path.GetFileName(pragma.Arguments(0)).ToLower
                            Dim existingPragma As VBPragma = Nothing
                            If Not TranslateHelpers.ImportTypeLibPragmas.TryGetValue(libFileName, existingPragma) Then
                                ' add pragma, different type libraries have different filename
                                TranslateHelpers.ImportTypeLibPragmas.Add(libFileName, pragma)
                            ElseIf pragma.Arguments(1) <> existingPragma.Arguments(1) Then
                                Solution.LogWarning(ParserMessageCategory.PragmaWarning, My.Resources.Resources.PragmaDifferentImportTypeLib)
                            End If

                        Case "applyrenamerules"
                            'Save Rename Rules in solution
                            Solution.ProcessApplyRenameRules(pragma)

                        Case "precommand"
                            ' Only the placeholders for the source project are expanded here,
                            ' because output paths are not known yet.
                            Dim command As String = ReplacePragmaPlaceholders(pragma.Arguments(0), False)
                            RunExternalCommand(command)

                        Case "setoption"
                            ' Only the ExcludeMethodBody option is recognized; CBool throws if the
                            ' second argument is not a Boolean.
                            Dim value As Boolean = CBool(pragma.Arguments(1))
                            If Functions.IsAnyOf(pragma.Arguments(0), "ExcludeMethodBody") Then
                                Me.ExcludeMethodBody = value
                            End If

                        Case Else
                            ' for all other pragmas: we don't have a CodeDOM root object so we should only cache them
                            Me.PreparsedPragmas.Add(pragma)
                    End Select
                End If
            End If
        Next

        ' update Prefix field only after all pragmas have been processed
        If Not String.IsNullOrEmpty(defaultPrefix) Then
            VBPragmas.SetPrefix(defaultPrefix)
        End If
    End Sub

    ''' <summary>
    ''' Parses statements in every item, possibly in parallel. Afterwards it drops items whose
    ''' symbol name contains '§'. The loop runs backwards so that RemoveAt does not shift items that
    ''' are still to be checked.
    ''' </summary>
    Public Sub ParseStatements()
        ' update the UI
        Solution.LogInfo(My.Resources.Resources.AnalyzingProject, Me.FileName)
        ' this task can be parallelized
        If Not MigrationFixes.SingleThreaded Then
            Parallel.ForEach(Me.ProjectItems, AddressOf VBProject.ParseStatementsProc)
        Else
            ' analyze all project items
            For Each item As VBProjectItem In Me.ProjectItems
                ParseStatementsProc(item)
            Next
        End If
        ' notify the extender
        ExtenderManager.Notify(OperationType.ProjectParseStatementsCompleted, Me.Solution, Me, Nothing, Nothing, Nothing, Nothing)

        For i As Integer = ProjectItems.Count - 1 To 0 Step -1
            'Remove skipped items which has Symbol with name '§' 
            If ProjectItems(i).Symbol.Name.ContainsChar("§"c) Then
                ProjectItems.RemoveAt(i)
            End If
        Next

    End Sub

    Friend Function PreProcessCode(ByVal text As String, ByVal isHiddenCode As Boolean) As String
        If Not VBPragmas.Disabled Then
            For Each pragma As VBPragma In PreparsedPragmas
                If pragma.Name = "preprocess" AndAlso isHiddenCode = pragma.GetBooleanArgument(3) Then
                    text = TranslateHelpers.ProcessCode(text, pragma)
                End If
            Next
        End If
        Return text
    End Function

    Friend Sub ProcessPragma(ByVal pragma As VBPragma, ByVal codeGenerationStep As Boolean, Optional ByVal prjItem As VBProjectItem = Nothing)
        Select Case pragma.Name
            Case "setlanguage"
                ' this pragma should have been processed earlier
                Dim langId As String = pragma.Arguments(1)
                If langId.Length = 0 Then
                    TranslateHelpers.SetTargetFramework(TranslateHelpers.GlobalTargetFramework)
                Else
                    TranslateHelpers.SetTargetFramework(CInt(langId))
                End If

            Case "adddisposabletype"
                ' this pragma must be processed when generating code
                If prjItem Is Nothing Then
                    If ProjectItems.Count = 0 Then Exit Sub
                    prjItem = ProjectItems(0)
                End If
                Dim symb As VBSymbol = prjItem.FindSymbol(pragma.Arguments(0), Nothing, True, Nothing, "")
                If symb IsNot Nothing Then
                    symb.SetModifiers(SymbolModifiers.Disposable)
                ElseIf codeGenerationStep Then
                    ' An unresolved type is reported only in the generation pass, so the warning
                    ' appears once.
                    Solution.LogWarning(ParserMessageCategory.PragmaWarning, My.Resources.Resources.PragmaUnresolvedType, pragma.Text)
                End If

            Case "addreference"
                ' this pragma must be processed when generating code
                If codeGenerationStep Then
                    AddAssemblyReference(pragma.Arguments(0))
                End If

            Case "addsourcefile"
                ' this pragma must be processed when generating code
                If codeGenerationStep Then
                    ' Argument 1 decides between linking the file in place and copying it into the
                    ' output folder; the path must be absolute and exist.
                    Dim srcFile As String = pragma.Arguments(0)
                    Dim useLink As Boolean = CBool(pragma.Arguments(1))
                    ' paths must be absolute
                    If Not Path.IsPathRooted(srcFile) Then
                        Solution.LogException(ParserMessageCategory.PragmaError, My.Resources.Resources.PragmaPathArgumentMustBeAbsolute, "addsourcefile", srcFile)
                    ElseIf Not File.Exists(srcFile) Then
                        Solution.LogException(ParserMessageCategory.PragmaError, My.Resources.Resources.PragmaFileArgumentNotFound, "addsourcefile", srcFile)
                    Else
                        Dim itemKind As ProjectItemKind = TranslateHelpers.GuessProjectItemKind(srcFile)
                        If useLink Then
                            ' the file is in a folder that is linked to the project file
                            Me._additionalLinkedFiles.Add(srcFile, itemKind)
                        Else
                            ' the file is in the project folder
                            Me._additionalSourceFiles.Add(srcFile, itemKind)
                        End If
                    End If
                End If

            Case "adddatafile"
                ' This pragma must be processed when generating code
                If codeGenerationStep Then
                    ' Patterns are relative to the project folder: "data\*.xml" with FilePath C:\p
                    ' searches C:\p\data. C:\p\data\a.xml is stored as data\a.xml by cutting the
                    ' base path and its separator.
                    Dim filePattern As String = pragma.Arguments(0).Replace("\"c, Path.DirectorySeparatorChar)
                    ' paths must be relative
                    If Path.IsPathRooted(filePattern) Then
                        Solution.LogException(ParserMessageCategory.PragmaError, My.Resources.Resources.PragmaPathArgumentCannotBeAbsolute, "adddatafile", filePattern)
                    Else
                        Dim basePath As String = Me.FilePath
                        Dim folder As String = ParseHelpers.CombinePath(basePath, Path.GetDirectoryName(filePattern))
                        Dim fileNamePattern As String = Path.GetFileName(filePattern)
                        For Each filePath As String In Directory.GetFiles(folder, fileNamePattern)
                            Me._dataFiles.Add(filePath.Substring(basePath.Length + 1))
                        Next
                    End If
                End If
            Case "addimports"
                ' This pragma must be processed when parsing others
                If Not codeGenerationStep Then
                    ' The second argument is stored as the dictionary value; a namespace already
                    ' present keeps its first flag.
                    Dim importClause As String = pragma.Arguments(0)
                    ' Check if Namespace  is already added
                    If ImportedNamespaces.ContainsKey(importClause) Then Exit Sub
                    Me.ImportedNamespaces.Add(importClause, CBool(pragma.Arguments(1)))
                End If

            Case "addprojectreference"
                'NOTE: This pragma must be processed after we analyzed all projects
                If codeGenerationStep Then
                    ' Relative project paths are resolved against this project's folder. The file
                    ' must exist, and it is recorded both for this project and for the solution,
                    ' each only once.
                    Dim projFile As String = pragma.Arguments(0)
                    Dim refFileName As String = pragma.Arguments(1)
                    ' paths must be relative to the project folder
                    If Not Path.IsPathRooted(projFile) Then
                        projFile = ParseHelpers.CombinePath(FilePath, projFile)
                    End If
                    If Not File.Exists(projFile) Then
                        Solution.LogException(ParserMessageCategory.PragmaError, My.Resources.Resources.ProjectFileNotFound, projFile)
                    Else
                        If Not _forcedProjectReferences.ContainsKey(projFile) Then
                            _forcedProjectReferences.Add(projFile, refFileName)
                        End If
                        If Not Solution.ForcedProjectReferences.ContainsKey(projFile) Then
                            Solution.ForcedProjectReferences.Add(projFile, refFileName)
                        End If
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Undoes InsertTraceCode: the pattern removes the reference line with the same GUID as
    ''' TRACE_GUID, each item removes its trace code, and the trace module item, its Module line and
    ''' its file are deleted.
    ''' </summary>
    Public Sub RemoveTraceCode()
        ' remove reference to the VB6Trace.dll
        FileText = Regex.Replace(FileText, "Reference=\*\\G\{71575411-6C1C-43A2-B100-AD1A8097AF2C.+?\r\n", String.Empty, RegexOptions.IgnoreCase)

        ' files containing trace code
        Dim moduleItem As VBProjectItem = Nothing
        For Each item As VBProjectItem In Me.ProjectItems
            item.RemoveTraceCode()
            ' see whether this is the module file
            If item.Name = MODULE_NAME Then
                moduleItem = item
            End If
        Next
        ' delete the added module item
        If moduleItem IsNot Nothing Then
            ' remove reference to the trace module from the project file
            FileText = Regex.Replace(FileText, OutputCode.FormatCode("Module=§0; §0.bas§n", MODULE_NAME), _
                                     String.Empty, RegexOptions.IgnoreCase)
            ProjectItems.Remove(moduleItem)
            ' delete the module file itself
            TranslateHelpers.FileDelete(moduleItem.FileName)
        End If
    End Sub

    ''' <summary>
    ''' The source placeholders are always expanded; the output project name, file and folder are
    ''' expanded only after migration, because they need OutputPath. Matching ignores case.
    ''' </summary>
    Public Function ReplacePragmaPlaceholders(ByVal text As String, ByVal postMigration As Boolean) As String
        ' replace ${VB6ProjectFile} with the full name of the VB6 project file
        text = Regex.Replace(text, "\${VB6ProjectFile}", FileName, RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "\${VB6ProjectPath}", FilePath, RegexOptions.IgnoreCase)

        ' other codes that are expanded only after migration
        If postMigration Then
            Dim outProjectPath As String = Path.GetDirectoryName(OutputProjectFile)

            text = Regex.Replace(text, "\${ProjectName}", NetName, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "\${ProjectFile}", OutputProjectFile, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "\${ProjectPath}", outProjectPath, RegexOptions.IgnoreCase)
        End If
        Return text
    End Function

    ''' <summary>
    ''' Uses the output file names of the solution's projects to turn matching TypeLib and control
    ''' file references into project references. It also resolves references given as project paths.
    ''' </summary>
    Private Sub ResolveProjectReferences()
        Dim dict As New StringDictionary(Of VBProject)()
        ' fill the dictionary with all project DLLs
        For Each prj As VBProject In Me.Solution.Projects
            Dim dllName As String = Path.GetFileName(prj.OutputExeFile)
            dict.Add(dllName, prj)
        Next
        ' replace each reference to an ActiveX DLL project with a reference to a project
        For n As Integer = Me.ProjectReferences.Count - 1 To 0 Step -1
            ' The loop walks backwards because RemoveAt is used; references appended at the end
            ' are beyond the start index, so they are not visited again.
            Dim projRef As VBProjectReference = Me.ProjectReferences(n)
            If projRef.Kind = ProjectReferenceKind.TypeLib Then
                Dim prj As VBProject = Nothing
                ' A type library that is the output of a non-Exe project in the solution becomes a
                ' project reference: lib.dll built by project Lib replaces the TypeLib entry.
                If dict.TryGetValue(Path.GetFileName(projRef.FileName), prj) AndAlso prj.Kind <> ProjectKind.Exe Then
                    Me.ProjectReferences.RemoveAt(n)
                    Me.ProjectReferences.Add(New VBProjectReference(Me, prj))
                End If
            End If
        Next

        ' check whether there are any 'file references' that match a project
        For n As Integer = _objectReferences.Count - 1 To 0 Step -1
            ' Control files become project references only when they are the output of a Control
            ' project.
            Dim objFile As String = Me._objectReferences.Item(n)
            Dim prj As VBProject = Nothing
            If dict.TryGetValue(Path.GetFileName(objFile), prj) AndAlso prj.Kind = ProjectKind.Control Then
                ' got it: this is actually a reference to a ActiveX Control project
                Me._objectReferences.RemoveAt(n)
                Me.ProjectReferences.Add(New VBProjectReference(Me, prj))
            End If
        Next

        'If project references are no VBLibrary find it in source project files
        For Each r As String In Me.ReferencedProjects
            ' Project-path references are resolved against this project's folder and must match a
            ' solution project's file name exactly; unmatched paths are ignored.
            Dim referenceFilename As String = ParseHelpers.CombinePath(Me.FilePath, r)

            For Each p As VBProject In Me.Solution.Projects
                If Functions.EqualStrings(p.FileName, referenceFilename) Then
                    Me.ProjectReferences.Add(New VBProjectReference(Me, p))
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Resolves raw references. Controls are resolved to a friendly name: partially translated
    ''' libraries get a full reference, and known libraries a reference by name. Unknown ones are
    ''' kept as object files. Library references without a name, or named stdole, are skipped,
    ''' because Parse already added stdole.
    ''' </summary>
    Private Sub ResolveReferences()
        'Resolve references
        For Each ref As Reference In Me._references
            If ref.IsControl Then
                ref.Name = ParseHelpers.GetTypelibFriendlyName(ref.FileName, ref.Guid, ref.Version, ref.Lcid, Me)
                If String.IsNullOrEmpty(ref.Name) Then
                    Solution.LogWarning(ParserMessageCategory.TypeLibWarning, My.Resources.Resources.UnnableToDetectLibPath, ref.FileName)
                End If
                If TranslateHelpers.IsPartiallyTranslatedTypeLibrary(ref.Name) Then
                    Me.ProjectReferences.Add(New VBProjectReference(Me, ref.Guid, ref.Version, ref.Lcid, ref.FileName, ref.Name))
                ElseIf ref.Name IsNot Nothing AndAlso TranslateHelpers.IsKnownTypeLibrary(ref.Name, False) Then
                    Me.ProjectReferences.Add(New VBProjectReference(Me, ref.Name))
                Else
                    ' re-parse the object only if this corresponds to an actual file
                    Me._objectReferences.Add(ref.FileName)
                End If
            Else
                Dim projRef As New VBProjectReference(Me, ref.Guid, ref.Version, ref.Lcid, ref.FileName, ref.Name)
                ' skip references to stdole and don't add if no name is present
                If Not String.IsNullOrEmpty(projRef.Name) AndAlso projRef.Name <> "stdole" Then
                    Me.ProjectReferences.Add(projRef)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resolves symbol types in each item, in item order, and then notifies the extender.
    ''' </summary>
    Public Sub ResolveSymbolTypes()
        For Each prjItem As VBProjectItem In Me.ProjectItems
            prjItem.ResolveSymbolTypes()
        Next
        ' notify the extender
        ExtenderManager.Notify(OperationType.ProjectResolveSymbolTypesCompleted, Me.Solution, Me, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Replaces every character other than letters, digits, '_' and '.' with '_': "my icon-1"
    ''' becomes "my_icon_1".
    ''' </summary>
    Private Function ResourceName_Replace(ByVal ma As Match) As String
        Return Regex.Replace(ma.Value, "[^A-Za-z0-9_.]", "_")
    End Function

    Public Sub RunExternalCommand(ByVal cmdText As String)
        Try
            Solution.LogInfo(My.Resources.Resources.RunningExternalCommand, cmdText)

            ' run the command
            ParseHelpers.ShellAndWait(cmdText, AppWinStyle.NormalFocus)
        Catch ex As Exception
            ' if we got an error, never break (it's just an expected warning and the BypassErrors flag will stop anyway)
            Solution.LogException(ParserMessageCategory.PragmaError, My.Resources.Resources.ErrorRunningExternalCommand, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the possibly changed project text back to the original file in the ANSI encoding.
    ''' </summary>
    Public Sub SaveSourceFile()
        File.WriteAllText(Me.FileName, Me.FileText, ParseHelpers.AnsiEncoding())
    End Sub

    Public Sub Write(Optional ByVal outDir As String = Nothing)
        If outDir Is Nothing Then outDir = Me.OutputPath
        Me.OutputPath = outDir

        ' An existing output folder is emptied first, so files from an earlier run do not remain.
        If Directory.Exists(outDir) Then
            ' clear the current contents of the directory (to remove obsolete files)
            Solution.LogInfo(My.Resources.Resources.CleaningDirectoryContents, outDir)
            TranslateHelpers.DirectoryDelete(outDir, True, 1)
        Else
            ' create the directory
            Solution.LogInfo(My.Resources.Resources.CreatingDirectory, outDir)
            Directory.CreateDirectory(outDir)
        End If

        ' write the project file
        Dim cp As Text.Encoding = DebugHelpers.ProjectFileEncoding(System.Text.Encoding.UTF8)
        ' The project file uses UTF-8 unless the debug settings choose another encoding.
        Solution.WriteTextFile(OutputProjectFile, ProjectFileText, cp)
        ' write the SCC file if there's one
        If Not String.IsNullOrEmpty(Me._sccFileText) Then
            Solution.WriteTextFile(SccFileName, Me._sccFileText, Nothing)
        End If
        Dim appConfig As String = GenerateAppConfigFile()
        If appConfig.Length > 0 Then
            Dim configfile As String = Path.Combine(OutputPath, "app.config")
            Solution.WriteTextFile(configfile, appConfig, cp)
        End If

        ' launch the Write routine for files
        For Each prjItem As VBProjectItem In Me.ProjectItems
            prjItem.Write(outDir)
        Next

        ' write files in the My Project subdirectory of outDir, such as resource, settings, and special items files
        WriteFilesInProjectFolder(outDir)

        ' copy the AssemblyKeyFile if there was one
        Dim delaySign As Boolean = False
        ' The key file is copied next to the project, matching the bare file name
        ' GenerateProjectFile put in AssemblyOriginatorKeyFile.
        Dim Keyfile As String = GetAssemblyKeyFile(delaySign, False)
        If Keyfile.Length > 0 AndAlso Not TranslateHelpers.FileCopy(Keyfile, Path.Combine(OutputPath, Path.GetFileName(Keyfile))) Then
            ' an error occurred (a warning is already on the error console)
            Solution.LogException(ParserMessageCategory.WriteError, My.Resources.Resources.UnableToCopyFile, Keyfile)
        End If

        ' copy data files
        For Each relFileName As String In Me._dataFiles
            Try
                ' do the copy, and check the destination path exists
                Dim fullPath As String = GetItemPath(relFileName)
                Dim destPath As String = ParseHelpers.CombinePath(OutputPath, relFileName)
                Dim destDir As String = Path.GetDirectoryName(destPath)
                If Not Directory.Exists(destDir) Then
                    Solution.LogInfo(My.Resources.Resources.CreatingDataDirectory, destDir)
                    Directory.CreateDirectory(destDir)
                End If
                ' do copy the file
                Solution.LogInfo(My.Resources.Resources.CopyingDataFile, relFileName)
                TranslateHelpers.FileCopy(fullPath, destPath)
            Catch
                ' error
                Solution.LogException(ParserMessageCategory.WriteError, My.Resources.Resources.CouldNotCopyFile, relFileName)
            End Try
        Next

        ' Execute PostCommand Pragmas
        For Each pragma As VBPragma In Me.Symbol.Pragmas
            ' The post commands run last, when the output project path they may refer to exists.
            If Functions.IsAnyOf(pragma.Name, "postcommand") Then
                Dim command As String = ReplacePragmaPlaceholders(pragma.Arguments(0), True)
                ' run the command
                RunExternalCommand(command)
            End If
        Next
        ' notify the extender
        ExtenderManager.Notify(OperationType.ProjectWritten, Me.Solution, Me, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Writes the generated texts into "My Project" under outDir, with localized resources among
    ''' them. It then copies the copied-kind additional source files, and the designer and .resx
    ''' files of forms and user controls, straight into OutputPath.
    ''' </summary>
    Private Sub WriteFilesInProjectFolder(ByVal outDir As String)
        Dim myProjectDir As String = ParseHelpers.CombinePath(outDir, "My Project")
        Directory.CreateDirectory(myProjectDir)
        ' Only Resources.resx is written with the resource encoding; the other files use the
        ' default encoding of File.WriteAllText.
        Dim cp As Text.Encoding = DebugHelpers.ResFileEncoding(System.Text.Encoding.UTF8)
        ' write files in the invisible subfolder
        WriteMyProjectFile(myProjectDir, "AssemblyInfo.vb", Me.AssemblyInfoFileText)
        WriteMyProjectFile(myProjectDir, "Resources.Designer.vb", Me.ResourcesDesignerFileText)
        WriteMyProjectFile(myProjectDir, "Resources.resx", Me.ResourcesResxFileText, cp)
        WriteMyProjectFile(myProjectDir, "Settings.Designer.vb", Me.SettingsDesignerFileText)
        WriteMyProjectFile(myProjectDir, "Settings.settings", Me.SettingsSettingsFileText)
        WriteMyProjectFile(myProjectDir, "VisualBasic6.Support.vb", Me.VisualBasic6SupportFileText)
        ' write localized resource files
        For Each locResFileName As String In Me._localizedResourceFiles.Keys
            WriteMyProjectFile(myProjectDir, locResFileName, Me._localizedResourceFiles.Item(locResFileName))
        Next

        WriteMyProjectFile(myProjectDir, "Application.Designer.vb", Me.ApplicationDesignerFileText)
        WriteMyProjectFile(myProjectDir, "Application.myapp", Me.ApplicationMyappFileText)

        'write additional files in the project folder
        For Each additionalSrcFile As KeyValuePair(Of String, ProjectItemKind) In Me._additionalSourceFiles
            Dim fileSource As String = additionalSrcFile.Key
            Dim itemKind As ProjectItemKind = additionalSrcFile.Value

            Solution.LogInfo(My.Resources.Resources.CopyingSourceFile, fileSource)

            Try
                Dim destFile As String = ParseHelpers.CombinePath(OutputPath, Path.GetFileName(fileSource))
                ' The designer and .resx siblings are copied only when the main file was copied
                ' and is a form or user control; either sibling may be missing.
                If TranslateHelpers.FileCopy(fileSource, destFile) AndAlso (itemKind = ProjectItemKind.Form OrElse itemKind = ProjectItemKind.UserControl) Then
                    ' copy designer.vb and resx files (which exist only for VB6 Migrated items)
                    Dim designerSource As String = Path.ChangeExtension(fileSource, ".Designer.vb")
                    If File.Exists(designerSource) Then
                        destFile = ParseHelpers.CombinePath(OutputPath, Path.GetFileName(designerSource))
                        TranslateHelpers.FileCopy(designerSource, destFile)
                    End If
                    Dim resxSource As String = Path.ChangeExtension(fileSource, "resx")
                    If File.Exists(resxSource) Then
                        destFile = ParseHelpers.CombinePath(OutputPath, Path.GetFileName(resxSource))
                        TranslateHelpers.FileCopy(resxSource, destFile)
                    End If
                End If
            Catch
                'Error
                Solution.LogException(ParserMessageCategory.WriteError, My.Resources.Resources.CouldNotCopyFile, fileSource)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Writes one file and logs any failure instead of throwing, so one bad file does not stop the
    ''' others.
    ''' </summary>
    Private Sub WriteMyProjectFile(ByVal myProjectDir As String, ByVal fileName As String, _
                                   ByVal fileText As String, Optional ByVal encodingType As System.Text.Encoding = Nothing)
        Dim fullFileName As String = ParseHelpers.CombinePath(myProjectDir, fileName)
        Try
            ' write the file
            Solution.LogInfo(My.Resources.Resources.Writing, fullFileName)
            If encodingType Is Nothing Then
                ' write contents with default encoding
                File.WriteAllText(fullFileName, fileText)
            Else
                ' write contents with encoding required by a specific file type
                ' (only resources files need this hack)
                File.WriteAllText(fullFileName, fileText, encodingType)
            End If
        Catch ex As Exception
            Me.Solution.LogException(ParserMessageCategory.WriteError, My.Resources.Resources.ErrorWritingOnFile, fullFileName, ex.Message)
        End Try
    End Sub


#Region "Public Properties"

    ''' <summary>
    ''' Created on first read as an upper-case GUID and then kept, so the ProjectGuid in the project
    ''' file and the GUID used by referencing projects are the same.
    ''' </summary>
    Public Property Guid() As String
        Friend Set(ByVal value As String)
            Me._guid = value
        End Set
        Get
            If Me._guid Is Nothing Then
                Me._guid = System.Guid.NewGuid.ToString().ToUpper()
            End If
            Return Me._guid
        End Get
    End Property

    ' the name of the assembly output
    Public ReadOnly Property AssemblyName() As String
        Get
            Return Me.Symbol.GetTextPragma("setname", Path.GetFileNameWithoutExtension(Me.OutputExeFile))
        End Get
    End Property

    ' project name after renaming
    Public ReadOnly Property NetName() As String
        Get
            Return Me.Symbol.GetTextPragma("setname", Me.Name)
        End Get
    End Property

    ' the filename of the exe this project creates 
    ' (.exe in Exe projects, .dll in ActiveXDll project, and .ocx in ActiveXControl projects)
    Public ReadOnly Property OutputExeFile() As String
        Get
            ' Without ExeName32 the extension follows the kind: project Calc as ActiveX DLL in
            ' C:\src gives C:\src\Calc.dll. Relative names are resolved against the project
            ' folder.
            Dim outFile As String = Me.GetProperty("ExeName32", "")
            If outFile.Length = 0 Then
                Select Case Me.Kind
                    Case ProjectKind.Exe, ProjectKind.ActiveXExe : outFile = Me.Name & ".exe"
                    Case ProjectKind.ActiveXDll : outFile = Me.Name & ".dll"
                    Case ProjectKind.Control : outFile = Me.Name & ".ocx"
                End Select
            End If

            ' make outfile full pathname if it is a relative path
            If Not Path.IsPathRooted(outFile) Then
                outFile = ParseHelpers.CombinePath(FilePath, outFile)
            End If
            Return outFile
        End Get
    End Property

    Public ReadOnly Property OutputProjectFile() As String
        Get
            ' Depends on OutputPath and NetName, so it is meaningful only after Write has set
            ' OutputPath.
            Return ParseHelpers.CombinePath(OutputPath, NetName) & ".vbproj"
        End Get
    End Property


    Public ReadOnly Property ProjectDump() As String
        Get
            ' Read from the dump file in the project folder on first use and then cached.
            If Me._projectDump Is Nothing Then
                Dim dumpFile As String = ParseHelpers.CombinePath(FilePath, "VBMT Project Dump\project.xml")
                Me._projectDump = ParseHelpers.ReadTextFile(dumpFile, False)
            End If

            Return Me._projectDump
        End Get
    End Property

    ' if true, application is rendered as a DLL
    Public ReadOnly Property RenderAsDll() As Boolean
        Get
            Dim prjKindPragma As VBPragma = Me.Symbol.Pragmas.Search("projectkind")
            Return If(prjKindPragma IsNot Nothing,
                prjKindPragma.Arguments(0).ToLower() = "dll",
                Me.Kind <> ProjectKind.Exe AndAlso Me.Kind <> ProjectKind.ActiveXExe)
        End Get
    End Property

    ''' <summary>
    ''' Gets the name of the .vbproj.vspscc file
    ''' </summary>
    Public ReadOnly Property SccFileName() As String
        Get
            Return Me.OutputProjectFile & ".vspscc"
        End Get
    End Property

    ' if true, application doesn't show a standard Form
    Public ReadOnly Property UsesSubMain() As Boolean
        Get
            ' "Sub Main" always counts; "(None)" counts only when the project is not rendered as a
            ' DLL.
            Return Me.StartupObject = "Sub Main" OrElse (Me.StartupObject = "(None)" AndAlso Not Me.RenderAsDll)
        End Get
    End Property

#End Region

End Class
