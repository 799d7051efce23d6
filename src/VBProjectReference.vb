Imports System.IO
Imports VBLibrary
Imports Resources = VBMigration.My.Resources.Resources

''' <summary>
''' Represents a reference to another project.
''' This reference can be to a source project
''' or to a VB library (like VBRUN or other DLL that can be
''' translated, as a COM DLL, OCX, etc).
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Name} [{Kind}]")>
Public Class VBProjectReference
    'Associated project
    Public ReadOnly Project As VBProject

    'Name of the library or referenced project
    ''' <summary>
    ''' Name of the library or referenced project
    ''' </summary>
    Public Name, AssemblyFile, NamespaceName As String

    'Full .NET name
    ''' <summary>
    ''' Full .NET name
    ''' </summary>
    Public ReadOnly FullNetName As String = String.Empty

    'Internal reference to a project
    ''' <summary>
    ''' Internal reference to a project
    ''' </summary>
    Public ReferencedProject As VBProject

    'Kind of reference (Project, VBLibrary, TypeLib)
    ''' <summary>
    '''Kind of reference (Project, VBLibrary, TypeLib)
    ''' </summary>
    Public Kind As ProjectReferenceKind = ProjectReferenceKind.Unknown

    'Internal IDE info
    ''' <summary>
    ''' Internal IDE info
    ''' </summary>
    Public ReadOnly Guid, Version, Lcid, FileName As String

    'Following properties are set only for generic reference
    ''' <summary>
    ''' Following properties are set only for generic reference
    ''' </summary>
    Public ReadOnly MinVersion, MaxVersion As String

    'Interop assembly generated for this reference
    ''' <summary>
    ''' Interop assembly generated for this reference
    ''' </summary>
    Public InteropAssembly As Reflection.Assembly

    'Indicates if the assembly was created via TlbImp.exe or
    'is a native .NET assembly
    ''' <summary>
    ''' Indicates if the assembly was created via TlbImp.exe or
    ''' is a native .NET assembly
    ''' </summary>
    Public ReadOnly IsNativeNetAssembly As Boolean

    'Real typelib name (not the display name)
    ''' <summary>
    ''' Real typelib name (not the display name)
    ''' </summary>
    Private ReadOnly _typeLibName As String

    'Trailing typelib number, '\<#>'
    Private ReadOnly _typeLibNumber As String

    'UI info
    ''' <summary>
    ''' UI info
    ''' </summary>
    Public PIADisplayName As String = String.Empty

    ''' <summary>
    ''' Processing weight of this reference
    ''' </summary>
    Public ProcessWeight As Single

    ''' <summary>
    ''' Main symbol for this reference
    ''' </summary>
    Public Symbol As VBSymbol

    'Processing info
    ''' <summary>
    ''' Processing info
    ''' </summary>
    Private ReadOnly _solution As VBSolution

    ''' <summary>
    ''' Suffix added to the interop folder name when no GUID, version and LCID are given.
    ''' </summary>
    Friend Const BINARYCOMP_SUFFIX As String = " (REF)"

    ''' <summary>
    ''' Create a reference to a source project.
    ''' </summary>
    Sub New(prj As VBProject, referencedProject As VBProject)
        Kind = ProjectReferenceKind.Project
        Project = prj
        _solution = Project.Solution
        Me.ReferencedProject = referencedProject
        Name = Me.ReferencedProject.Name
        IsNativeNetAssembly = False
    End Sub

    ''' <summary>
    ''' Create a reference from a VB Library.
    ''' </summary>
    Sub New(prj As VBProject, ByVal libName As String)
        Kind = ProjectReferenceKind.VBLibrary
        Project = prj
        _solution = Project.Solution
        Me.Name = libName
        NamespaceName = TranslateHelpers.GetTypeLibraryNamespace(libName)
        IsNativeNetAssembly = False
    End Sub

    ''' <summary>
    ''' Create a reference from a type library (generates an Interop Assembly).
    ''' </summary>
    Sub New(prj As VBProject, guid$, version$, lcid$, fileName$, ByVal typeLibName$)
        'TypeLib resolution by its GUID / version
        Dim newFileName = GetTypeLibFileName(fileName, guid, version, lcid, prj.FilePath, PIADisplayName, prj)
        If newFileName Is Nothing Then
            If VB6SpecialMethods.ConditionalBreak(1) Then
                Stop
            End If
            Call prj.Solution.LogException(ParserMessageCategory.TypeLibError, Resources.CannotFindLibrary, fileName)
            ' Returning here happens before Project, _solution and Kind are assigned, so the
            ' reference keeps Kind Unknown and Project Nothing.
            Exit Sub
        Else
            fileName = newFileName
        End If

        If typeLibName = String.Empty Then
            typeLibName = Path.GetFileNameWithoutExtension(fileName)
        End If

        Project = prj
        _solution = prj.Solution
        Me.Guid = guid
        Me.Version = version
        Me.Lcid = lcid
        Me.FileName = DropTypelibNumber(fileName)
        Me._typeLibNumber = GetTypeLibNumber(fileName)
        Me._typeLibName = typeLibName

        ' Appending ".0" guarantees at least two parts even without a dot. "2.1" gives "2.1.0", so
        ' MaxVersion = "2" and MinVersion = "1". "2" gives MaxVersion = "2" and MinVersion = "0".
        ' An empty version gives "" and "0".
        Dim verInfo = (Me.Version & ".0").Split(New Char() {"."c})
        MaxVersion = verInfo(0)
        MinVersion = verInfo(1)

        Try
            ' The full file name, still carrying any "\<n>" suffix, is passed on so that the
            ' numbered type library inside the file is the one imported.
            InteropAssembly = VBProjectReference.CreateInteropAssembly(fileName, guid, version,
                                                                  lcid, Project, PIADisplayName, IsNativeNetAssembly)
        Catch
            Call _solution.LogException(ParserMessageCategory.TypeLibError, Resources.FailCreatingInteropAssembly, fileName, version)
            Exit Sub
        End Try

        ' Kind stays Unknown after this exit, so AdjustTypelibReferences and CreateSymbols add no
        ' types for this reference.
        If InteropAssembly Is Nothing Then
            If VB6SpecialMethods.ConditionalBreak(1) Then
                Stop
            End If
            Exit Sub
        End If

        Dim fullName = InteropAssembly.GetName().Name
        verInfo = fullName.Split(New Char() {"."c})
        ' Only the last dot-separated part of the assembly name is kept. "Interop.ABC" gives Name
        ' = "ABC".
        Name = verInfo(verInfo.Length - 1)
        NamespaceName = TranslateHelpers.GetTypeLibraryNamespace(Name)
        If IsNativeNetAssembly Then
            ' FullNetName is filled only for native .NET assemblies. "A.B" gives "A_B". Otherwise
            ' it stays empty.
            FullNetName = fullName.Replace("."c, "_"c)
        End If

        ' FileName is set just above and ReferencedProject is Nothing here. The result therefore
        ' depends only on whether Name is a known type library.
        If HasNetEquivalent() = True Then
            Kind = ProjectReferenceKind.VBLibrary
        Else
            Kind = ProjectReferenceKind.TypeLib
            ' The dictionary is shared across all references. The first assembly registered under
            ' a name wins, and later ones with the same Name are skipped.
            If Not TranslateHelpers.ReferencedCOMTypeLibs.ContainsKey(Name) Then
                TranslateHelpers.ReferencedCOMTypeLibs.Add(Name, InteropAssembly.GetName())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adjust internal references to other type libraries,
    ''' changing it to project or VB Library references as necessary.
    ''' </summary>
    Public Sub AdjustTypelibReferences()
        If Kind <> ProjectReferenceKind.TypeLib Then Exit Sub

        For Each prj In _solution.Projects
            ' This skips the owning project so a reference never points back at itself.
            If prj Is Project Then Continue For
            If prj.Kind = ProjectKind.Unknown Then Continue For
            'compare the project output file
            If prj.OutputExeFile = FileName Then
                Kind = ProjectReferenceKind.Project
                ReferencedProject = prj
                Name = ReferencedProject.Name
                Exit Sub
            End If
        Next
    End Sub

    Private Function ConvertAndCreateAddTypeSymbol(ty As Type) As VBSymbol
        Dim netType = Functions.ConvertTypeNameToNetType(NamespaceName & "." & ty.Name, ty, False)
        Return CreateAddTypeSymbol(netType)
    End Function

    Private Function CreateAddTypeSymbol(ty As Type) As VBSymbol
        Dim typeSymbol As VBSymbol = Nothing
        Dim typeModifiers As SymbolModifiers = SymbolModifiers.External
        Dim attr As VB6ObjectAttribute
        Dim typeName As String
        Dim symbolKind As SymbolKind
        Dim coClassAttr As System.Runtime.InteropServices.CoClassAttribute

        typeName = ty.Name
        ' Only the part after the first '+' is kept. "A+B" gives "B".
        Dim pos As Integer = typeName.IndexOf("+"c)
        If pos >= 0 Then
            typeName = typeName.Split("+"c)(1)
        End If

        ' Classes that are COM objects get no symbol and return Nothing before any conversion is
        ' done.
        If ty.IsClass AndAlso ty.IsCOMObject Then
            Return Nothing
        End If

        ty = Functions.ConvertTypeNameToNetType(ty.FullName, ty, False)

        attr = Functions.GetCustomAttribute(Of VB6ObjectAttribute)(ty)

        If Not attr Is Nothing Then
            ' TypeName is expected in "Lib.Type" form, and "X.Y" gives "Y". A TypeName without a
            ' dot throws here.
            typeName = attr.TypeName.Split("."c)(1)
            If Not attr.MappingType Is Nothing Then
                'Convert the IID type
                ty = attr.MappingType
                Functions.GetCustomAttribute(Of VB6ObjectAttribute)(ty)
            End If
        End If

        coClassAttr = Functions.GetCustomAttribute(Of System.Runtime.InteropServices.CoClassAttribute)(ty)
        If Not coClassAttr Is Nothing Then
            ' UseClassSuffix is added only when the type has both CoClass and ComImport
            ' attributes.
            If Functions.GetCustomAttribute(Of System.Runtime.InteropServices.ComImportAttribute)(ty) IsNot Nothing Then
                'See "WIA" type library, objects "DeviceManagerClass", "DeviceManager"
                typeModifiers = typeModifiers Or SymbolModifiers.UseClassSuffix
            End If
        End If

        ' Delegates never get a symbol, and the function returns Nothing for them.
        If Not GetType([Delegate]).IsAssignableFrom(ty) Then
            symbolKind = SymbolKind.Unknown
            ' The order of tests matters. Enums and COM classes holding constants must become Enum
            ' before the IsClass test, and standard modules are classes too, so they must be
            ' checked before IsClass.
            If ty.IsEnum OrElse ParseHelpers.IsComClassWithConstants(ty) Then
                symbolKind = SymbolKind.Enum
            ElseIf ty.IsDefined(GetType(CompilerServices.StandardModuleAttribute), False) Then
                symbolKind = SymbolKind.Module
            ElseIf ty.IsClass Then
                symbolKind = SymbolKind.Class
            ElseIf ty.IsInterface AndAlso
                (Functions.GetCustomAttribute(Of System.Runtime.InteropServices.ComImportAttribute)(ty) Is Nothing OrElse
                Not ty.Name.StartsWithChar("_"c)) Then 'ignore COM interfaces with a leading underscore
                symbolKind = SymbolKind.Class
            ElseIf ty.IsValueType Then
                symbolKind = SymbolKind.Type
            End If

            ' Symbol.Symbols, TypeSymbols and PublicSymbols are shared across parallel calls, so
            ' additions stay under the lock. CreateChildSymbols only fills the new symbol and runs
            ' outside it.
            If symbolKind <> SymbolKind.Unknown Then
                typeSymbol = New VBSymbol(typeName, Nothing, Nothing, symbolKind, SymbolScope.Public, typeModifiers)
                typeSymbol.Parent = Symbol
                SyncLock _solution.Locker
                    Symbol.Symbols.Add(typeSymbol)
                End SyncLock

                typeSymbol.CreateChildSymbols(ty)
            End If
        End If

        ' Nothing is returned for delegates and for types that matched no kind above.
        If typeSymbol Is Nothing Then Return Nothing

        Dim isGlobal As Boolean
        If typeSymbol.Kind = SymbolKind.Module OrElse
           typeSymbol.Kind = SymbolKind.Enum Then
            'Modules should have the Global Class (VB_PredeclaredId) attribute
            'Enums here aren't COM, so they weren't registered to follow this rule,
            'but they work as Global Classes too, so I consider them in the same way
            isGlobal = True
        Else
            'Classes referenced by this typelib with the attribute 'TypeLibTypeFAPPOBJECT'
            'should be a 'global class'. If the '[VB6:TypeLibTypeFAPPOBJECT]' custom attribute
            'is defined, add the Global modifier
            Dim typeLibTypeAttr As System.Runtime.InteropServices.TypeLibTypeAttribute = Nothing
            Dim annotationAttr As VB6AnnotationAttribute = Nothing
            If Functions.TryGetCustomAttribute(ty, typeLibTypeAttr) AndAlso (typeLibTypeAttr.Value And System.Runtime.InteropServices.TypeLibTypeFlags.FAppObject) <> 0 Then
                isGlobal = True
            ElseIf Functions.TryGetCustomAttribute(ty, annotationAttr) AndAlso annotationAttr.GlobalClass Then
                isGlobal = True
            ElseIf coClassAttr IsNot Nothing AndAlso Functions.TryGetCustomAttribute(coClassAttr.CoClass, typeLibTypeAttr) AndAlso (typeLibTypeAttr.Value And System.Runtime.InteropServices.TypeLibTypeFlags.FAppObject) <> 0 Then
                isGlobal = True
            End If

            If isGlobal Then Call typeSymbol.SetModifiers(SymbolModifiers.GlobalClass)
            If Not annotationAttr Is Nothing AndAlso annotationAttr.UseClassSuffix Then
                Call typeSymbol.SetModifiers(SymbolModifiers.UseClassSuffix)
                Call typeSymbol.ClearModifiers(SymbolModifiers.External)
            End If
        End If

        ' Value holds the type after name conversion and MappingType substitution, which may
        ' differ from the type passed in.
        typeSymbol.Value = ty
        SyncLock _solution.Locker
            TypeSymbols.Add(typeSymbol)
            If isGlobal Then
                ' Members of global types go into PublicSymbols so they resolve without qualifying
                ' them by the type name.
                PublicSymbols.AddRange(typeSymbol.Symbols)
            End If
        End SyncLock

        Return typeSymbol
    End Function

    ''' <summary>
    ''' Create the Interop Assembly for a given TypeLib.
    ''' </summary>
    ''' 
    Public Shared Function CreateInteropAssembly(fileName$, guid$, version$, lcid$, prj As VBProject, ByRef piaDisplayName As String, Optional ByRef isNativeNetAssembly As Boolean = False, Optional ignorePragmas As Boolean = False) As Reflection.Assembly
        Dim typeLibCache As TypeLibInfo = New TypeLibInfo()

        Dim useDefaultKeyFile As Boolean
        useDefaultKeyFile = True

        Dim command$
        command = OutputCode.FormatString("""§0"" ", fileName)
        DebugHelpers.Trace(2, Resources.TraceCreateInteropAssembly, fileName, guid, version, lcid, prj.Name, piaDisplayName)

        'See if a conversion preference is selected
        Dim pragma As VBPragma = Nothing
        If Not ignorePragmas Then
            If TranslateHelpers.ImportTypeLibPragmas.TryGetValue(Path.GetFileName(fileName), pragma) OrElse TranslateHelpers.ImportTypeLibPragmas.TryGetValue(fileName, pragma) Then
                useDefaultKeyFile = False
                command = pragma.Arguments(1)
                DebugHelpers.Trace(1, Resources.TraceUsingImportTypeLibPragma, fileName, command)
            End If
        End If

        'If the pragma contains '@<linkFilename>' the tlbimp.exe utility shall not be invoked;
        'instead the specified filename shall be LoadFile() and use to replace the
        'the referencing library namespace.
        If Not pragma Is Nothing AndAlso command.StartsWithChar("@"c) Then
            Dim interopFileName = command.Substring(1)
            Dim ia = AssemblyLoader.LoadFile(interopFileName, False, True)
            If Not ia Is Nothing Then
                Dim fullName = ia.GetName().FullName
                If Not CBool(pragma.Arguments(3)) AndAlso Not TranslateHelpers.AliasedTypeLibs.ContainsKey(fullName) Then TranslateHelpers.AliasedTypeLibs.Add(fullName, ia)
                TranslateHelpers.ParseAssembly(ia)
                DebugHelpers.Trace(2, Resources.TraceReturningAssembly, interopFileName)
                Return ia
            Else
                prj.Solution.LogException(ParserMessageCategory.TypeLibError,
                                           Resources.CannotReplaceLibraryForAssembly,
                                           fileName, interopFileName)
                'Resort using giving warning
                useDefaultKeyFile = True
                command = OutputCode.FormatString("""§0"" ", fileName)
            End If
        End If

        'TypeLib Equivalence
        Dim alternateFilename = SpecialRulesManager.GetTypelibEquivalentAssemblyFilename(fileName, guid, version, lcid, prj)
        If Not String.IsNullOrEmpty(alternateFilename) Then
            Dim asm = AssemblyLoader.LoadFile(alternateFilename, False, True)
            If asm IsNot Nothing Then
                DebugHelpers.Trace(2, Resources.TraceApplySpecialRuleManager, alternateFilename)
                ' An equivalent assembly is returned without a TypeLibIndex entry, and
                ' isNativeNetAssembly is not changed.
                Return asm
            Else
                DebugHelpers.Trace(2, Resources.TraceApplySpecialRuleManagerFailed, alternateFilename)
            End If
        End If

        'if the typelib has an associated PIA, use it (don't try to use TlbImp because it thinks it's necessary to import it)
        If piaDisplayName.Length > 0 Then
            Dim piaAssembly = AssemblyLoader.Load(piaDisplayName, False)
            If piaAssembly IsNot Nothing Then
                Dim piaAssemblyName As String = piaAssembly.GetName().Name
                If (TypeLibIndex.SearchByName(piaAssemblyName) Is Nothing) Then
                    typeLibCache.IsPIA = True
                    typeLibCache.Name = piaAssemblyName
                    typeLibCache.AlternateName = SpecialRulesManager.GetTypeLibAlternateName(typeLibCache.Name)
                    typeLibCache.Guid = guid
                    typeLibCache.Version = version
                    typeLibCache.TypeLibFileName = DropTypelibNumber(fileName)
                    typeLibCache.TypeLibNumber = GetTypeLibNumber(fileName)
                    TypeLibIndex.AddTypeLibInfo(typeLibCache)
                End If

                DebugHelpers.Trace(2, Resources.TraceReturningPIA, fileName)
                Return piaAssembly
            Else
                DebugHelpers.Trace(2, Resources.TraceReturningPIAFailed, fileName)
                ' piaDisplayName is passed ByRef, so the caller's PIADisplayName is cleared when
                ' the PIA cannot be loaded.
                piaDisplayName = String.Empty
            End If
        End If

        'Look for an up-to-date interop assembly in the cache

        Dim tinfo = TypeLibIndex.SearchByGuid(guid, version)
        If tinfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(tinfo.InteropFileName) Then
            Dim interopFileName = tinfo.GetInteropFileName()
            If tinfo.AssemblyIsUpToDate() AndAlso
               ((tinfo.TlbImpCommand = String.Empty AndAlso useDefaultKeyFile = True) OrElse
                tinfo.TlbImpCommand = command) Then

                Dim ia = AssemblyLoader.LoadFile(interopFileName, False, False)
                If ia IsNot Nothing Then
                    DebugHelpers.Trace(2, Resources.TraceItemNotFoundInCache, interopFileName)
                    isNativeNetAssembly = tinfo.IsNativeNetAssembly
                    Return ia
                Else
                    DebugHelpers.Trace(2, Resources.TraceAssemblyNotFoundInCache, interopFileName)
                End If
            Else
                DebugHelpers.Trace(2, Resources.TraceAssemblyOutdatedInCache, interopFileName)
            End If
        End If

        'remove the outdated interop dll from the cache
        If Not tinfo Is Nothing Then
            TypeLibIndex.RemoveTypeLibInfo(tinfo)
        End If

        Dim toolPath = TranslateHelpers.FindFrameworkUtility("TlbImp.exe")
        If toolPath.Length = 0 OrElse Not File.Exists(toolPath) Then
            prj.Solution.LogException(ParserMessageCategory.TypeLibError,
                                       Resources.TlbImpToolNotFound)
            If VB6SpecialMethods.ConditionalBreak(0) Then Stop
            Return Nothing
        Else
            ' The "\<n>" suffix selects a type library inside the file and is not part of the
            ' path, so it is removed before the existence check.
            If Not File.Exists(DropTypelibNumber(fileName)) Then
                prj.Solution.LogException(ParserMessageCategory.TypeLibError,
                                           Resources.CannotFindLibrary,
                                           fileName)
                If VB6SpecialMethods.ConditionalBreak(0) Then Stop
                Return Nothing
            End If
        End If

        ' Create the assembly and set up the needed parameters for the command line
        If useDefaultKeyFile = True Then
            command &= GetDefaultKeyFile()
        End If
        prj.Solution.LogInfo(Resources.ConvertingLibrary, fileName)

        Dim interopFolder = TypeLibInfo.GetFolderName(DropTypelibNumber(fileName), version, guid)
        ' The suffix gives references with no GUID, version and LCID their own folder, apart from
        ' registered ones.
        If guid = String.Empty AndAlso version = String.Empty AndAlso lcid = String.Empty Then
            interopFolder &= BINARYCOMP_SUFFIX
        End If

        Try
            If Directory.Exists(interopFolder) Then
                If Not TranslateHelpers.DirectoryDelete(interopFolder, True, 3) Then
                    prj.Solution.LogException(ParserMessageCategory.TypeLibError, Resources.CannotClearDirectory, interopFolder)
                End If
            Else
                Directory.CreateDirectory(interopFolder)
                DebugHelpers.Trace(3, Resources.TraceCreatingDirectory, interopFolder)
            End If
        Catch ex As Exception
            ' An exception is ignored when the folder exists anyway. Only a missing folder aborts
            ' the import.
            If Directory.Exists(interopFolder) = False Then
                prj.Solution.LogException(ParserMessageCategory.TypeLibError, Resources.CannotCreateDirectory, interopFolder, ex.Message)
                If VB6SpecialMethods.ConditionalBreak(0) Then Stop
                Return Nothing
            End If
        End Try

        'Change working dir
        Dim currentDir As String = Directory.GetCurrentDirectory()
        ' The output is expected in the interop folder, where TlbImp writes by default. The
        ' current directory is process-wide.
        Directory.SetCurrentDirectory(interopFolder)

        'Execute tool
        Dim output As String = Nothing
        Dim exitCode = ParseHelpers.RunExecutable(toolPath, command, output)

        'Restore working directory
        Directory.SetCurrentDirectory(currentDir)

        'Process result files
        Dim resultFiles = Directory.GetFiles(interopFolder)
        Dim assemblyName As String

        ' With no output, a .dll beside a .tlb is copied in as a native .NET assembly. Any other
        ' input is treated as a failure.
        If resultFiles.Length = 0 Then
            'tlbimp created no file, try to use the '.dll' beside the '.tlb'
            Dim sourceInteropAssembly = Path.ChangeExtension(fileName, ".dll")

            If Path.GetExtension(fileName).ToLower() <> ".tlb" OrElse
                Not File.Exists(sourceInteropAssembly) OrElse
                Not AssemblyLoader.IsValidAssembly(sourceInteropAssembly) Then

                'Cannot find a substitute
                prj.Solution.LogException(ParserMessageCategory.TypeLibError, Resources.ErrorConvertingLibrary, fileName)
                If VB6SpecialMethods.ConditionalBreak(0) Then Stop
                Return Nothing
            End If

            assemblyName = Path.Combine(interopFolder, Path.GetFileName(sourceInteropAssembly))
            TranslateHelpers.FileCopy(sourceInteropAssembly, assemblyName)
            isNativeNetAssembly = True

            DebugHelpers.Trace(2, Resources.TraceCannotCopyAssemblyFile, sourceInteropAssembly, assemblyName)
        Else
            ' A single .dll is taken directly. With several files, the import message names the
            ' main assembly.
            If resultFiles.Length = 1 AndAlso Path.GetExtension(resultFiles(0)).ToLower() = ".dll" Then
                assemblyName = resultFiles(0)
            Else
                Dim match = System.Text.RegularExpressions.Regex.Match(output, "Type library imported to (?<name>\S+)",
                                System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                If match.Success Then
                    assemblyName = ParseHelpers.CombinePath(interopFolder, match.Groups("name").Value)
                Else
                    If VB6SpecialMethods.ConditionalBreak(0) Then Stop
                    prj.Solution.LogWarning(ParserMessageCategory.TypeLibError, Resources.ErrorConvertingLibrary, fileName)
                    Return Nothing
                End If
            End If

            'tlbimp reached success (though warnings...?)
            DebugHelpers.Trace(2, Resources.TraceTlbImpResult, exitCode.ToString(), resultFiles.Length.ToString(), assemblyName)

            ' A non-zero exit code is only a warning, and the produced assembly is still loaded
            ' and cached.
            If exitCode <> 0 Then
                If VB6SpecialMethods.ConditionalBreak(0) Then Stop
                prj.Solution.LogWarning(ParserMessageCategory.TypeLibWarning, Resources.ToolTlbImpReturnedCode, exitCode, fileName)
            End If
        End If

        Dim interopAssembly = AssemblyLoader.LoadFrom(assemblyName, False)
        If interopAssembly Is Nothing Then
            DebugHelpers.Trace(1, Resources.TraceFailLoadingAssembly, assemblyName)
            Return Nothing
        End If

        typeLibCache.Name = interopAssembly.GetName().Name
        typeLibCache.AlternateName = SpecialRulesManager.GetTypeLibAlternateName(typeLibCache.Name)
        typeLibCache.Guid = guid
        typeLibCache.Version = version
        typeLibCache.TypeLibFileName = DropTypelibNumber(fileName)
        typeLibCache.TypeLibNumber = GetTypeLibNumber(fileName)
        typeLibCache.InteropFileName = Path.GetFileName(assemblyName)
        typeLibCache.TlbImpCommand = If(useDefaultKeyFile, String.Empty, command)
        typeLibCache.IsNativeNetAssembly = isNativeNetAssembly
        typeLibCache.TypeLibraryNamespace = TranslateHelpers.GetTypeLibraryNamespace(typeLibCache.Name)

        TypeLibIndex.AddTypeLibInfo(typeLibCache)
        DebugHelpers.Trace(3, Resources.TraceAssemblyAddedOnCache, assemblyName, typeLibCache.Name, typeLibCache.Version)

        Return interopAssembly
    End Function

    ''' <summary>
    ''' Create the symbol constants which mimics the types at this library.
    ''' </summary>
    Public Sub CreateSymbols()
        ' AdjustTypelibReferences must run first because it can change Kind to Project, which
        ' decides the branch taken below.
        _solution.LogInfo(Resources.CreatingLibrarySymbols, Name, Project.Name)

        AdjustTypelibReferences()

        'The main symbol for this reference
        Symbol = New VBSymbol(Name, Nothing, Project.Symbol, SymbolKind.PrjReference)
        Symbol.Value = Me

        If Kind = ProjectReferenceKind.VBLibrary Then
            'Load type information from assembly
            Dim types = TranslateHelpers.GetTypesInLibrary(Name)
            If Not MigrationFixes.SingleThreaded Then
                ' CreateAddTypeSymbol runs concurrently here. Every write to the shared
                ' collections inside it is done under _solution.Locker.
                Parallel.ForEach(types, AddressOf CreateAddTypeSymbol)
            Else
                For Each ty In types
                    CreateAddTypeSymbol(ty)
                Next
            End If

            _solution.AdvanceProgress(Me, 0)

        ElseIf Kind = ProjectReferenceKind.TypeLib Then
            'create symbols for INTEROP-TypeLibs

            Dim types = Functions.GetAssemblyTypes(InteropAssembly, False)
            If Not MigrationFixes.SingleThreaded Then
                Parallel.ForEach(types, AddressOf ConvertAndCreateAddTypeSymbol)
            Else
                For Each ty In types
                    ConvertAndCreateAddTypeSymbol(ty)
                Next
            End If

            _solution.AdvanceProgress(Me, 0)
        Else
            'Source projects with COM Global Class
            If Kind = ProjectReferenceKind.Project Then

                For Each t In ReferencedProject.PublicTypes
                    If t.Scope = SymbolScope.Public AndAlso t.Kind <> SymbolKind.Module Then
                        ' This path runs on one thread, so no lock is taken. Modules are skipped
                        ' and enum members become public symbols.
                        Me.TypeSymbols.Add(t)
                        If t.Kind = SymbolKind.Enum Then
                            PublicSymbols.AddRange(t.Symbols)
                        End If
                    End If
                Next

                'Can have a global class with constants
                For Each item In ReferencedProject.ProjectItems
                    If item.Symbol.IsGlobalClass() Then
                        For Each s In item.Symbol.Symbols
                            ' Enums and user types of a global class stay qualified. Other public
                            ' members become public symbols.
                            If s.Scope = SymbolScope.Public AndAlso
                               s.Kind <> SymbolKind.Enum AndAlso
                               s.Kind <> SymbolKind.Type Then
                                PublicSymbols.Add(s)
                            End If
                        Next
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' List of symbols from all library types.
    ''' </summary>
    Public ReadOnly PublicSymbols As New VBSymbolCollection
    Public ReadOnly TypeSymbols As New VBSymbolCollection


    ''' <summary>
    ''' Remove the trailing '\&lt;n&gt;' typelib number from a file name.
    ''' </summary>
    Private Shared Function DropTypelibNumber(fileName As String) As String
        ' Only a backslash followed by one final digit is removed. "C:\x\lib.dll\3" becomes
        ' "C:\x\lib.dll", while "lib.dll\12" is unchanged.
        Return Text.RegularExpressions.Regex.Replace(fileName, "\\\d$", String.Empty)
    End Function

    ''' <summary>
    ''' Replace 'ProgramFiles' and 'CommonProgramFiles' environment variables.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ExpandEnvironmentVariables(name As String) As String
        Dim path As String

        'If this process runs as a 64 bit process
        If Environment.Is64BitProcess Then
            path = System.Text.RegularExpressions.Regex.Replace(name, "%CommonProgramFiles%",
                                                                "%CommonProgramFiles(x86)%",
                                                                System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            path = System.Text.RegularExpressions.Regex.Replace(path, "%ProgramFiles%",
                                                                "%ProgramFiles(x86)%",
                                                                System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return Environment.ExpandEnvironmentVariables(path)
        End If

        Return Environment.ExpandEnvironmentVariables(name)
    End Function

    Public Shared Function GetDefaultKeyFile() As String
        Try
            Dim snkFileName As String
            'For compatibility (ex.: TLB created if signed DLL are referenced)
            'use the '.snk' file found beside the executable
            snkFileName = Path.Combine(Path.GetDirectoryName(
                                       Reflection.Assembly.GetExecutingAssembly().Location),
                                       "TlbImp_AxImp.snk")
            If File.Exists(snkFileName) Then
                ' An empty .snk file is ignored. Any exception also yields an empty string, and
                ' TlbImp then runs without /keyfile.
                If FileLen(snkFileName) > 0 Then
                    Return " /keyfile:" & TranslateHelpers.EmbedInQuotes(snkFileName, False)
                End If
            End If
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' TypeLib File name from Guid/Version/Lcid (utility for IMPORTS).
    ''' </summary>
    Public Shared Function GetTypeLibFileName(fileName$, guid$, version$, lcid$, projectPath$, ByRef piaDisplayName As String, prj As VBProject) As String
        Dim registryKeyName As String
        Dim ret As String = Nothing

        Dim typeLibNumber = GetTypeLibNumber(fileName)

        'build the TypeLib registration registry key info
        registryKeyName = OutputCode.FormatString("TypeLib\{§0}\§1", guid, version)

        'see if this version of the library is registered
        Dim registryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(registryKeyName)
        ' The retry converts each decimal part to hex. "1.10" is looked up as "1.A". It happens
        ' only when the first key is missing and the version has the form digits.digits.
        If registryKey Is Nothing AndAlso Text.RegularExpressions.Regex.IsMatch(version, "^\d+\.\d+$") Then
            Dim numbers = version.Split("."c)
            Dim verNumber = CInt(numbers(0))
            Dim revNumber = CInt(numbers(1))
            registryKeyName = OutputCode.FormatString("TypeLib\{§0}\§1.§2", guid, Hex(verNumber), Hex(revNumber))

            'see if this version of the library is registered
            registryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(registryKeyName)
        End If

        DebugHelpers.Trace(2, "GetTypeLibFileName: FILENAME={0}, GUID={1}, VERSION={2}, LCID={3}, PRJPATH={4}", fileName, guid, version, lcid, projectPath)
        If registryKey Is Nothing Then
            'see if any version of the library is registered
            DebugHelpers.Trace(2, "  RegistryKey ""{0}"" not found", registryKeyName)
            registryKeyName = OutputCode.FormatString("TypeLib\{§0}", guid)
            Dim baseKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(registryKeyName)
            If baseKey IsNot Nothing Then
                ' This takes the last subkey in the registry's enumeration order.
                Dim lastVersion = baseKey.GetSubKeyNames().LastOrDefault()
                If Not String.IsNullOrEmpty(lastVersion) Then
                    registryKeyName = OutputCode.FormatString("TypeLib\{§0}\§1", guid, lastVersion)
                    'see if this version of the library is registered
                    registryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(registryKeyName)
                End If
                baseKey.Close()
            End If
        End If

        'has "guid\version" been registered (e.g. Internet Transfer Control 6.0 -> {48E59290-9880-11CF-9754-00AA00C00908}\1.2 )?
        If Not registryKey Is Nothing Then
            'if this library has a specified PIA, get its display name
            If Path.GetExtension(fileName).ToLower() <> ".ocx" Then
                piaDisplayName = registryKey.GetValue("PrimaryInteropAssemblyName", String.Empty).ToString()
            End If

            'find the win32/win64 registration for this version of the library
            'find the lowest language ID (zero means "neutral") that has a subkey for the current platform
            Dim platformKey As Microsoft.Win32.RegistryKey = Nothing

            ' LCID subkeys are tried in this fixed order, win32 before win64 within each. A key
            ' with no default value is closed and skipped. The lcid argument is not used in the
            ' search.
            For Each subKeyName In New String() {"0", "9", "1", "2", "3", "4", "5", "6", "7", "8"}
                platformKey = registryKey.OpenSubKey(subKeyName & "\win32")
                If Not platformKey Is Nothing Then
                    If Not platformKey.GetValue(String.Empty) Is Nothing Then
                        Exit For
                    End If
                    platformKey.Close()
                End If
                platformKey = registryKey.OpenSubKey(subKeyName & "\win64")
                If Not platformKey Is Nothing Then
                    If Not platformKey.GetValue(String.Empty) Is Nothing Then
                        Exit For
                    End If
                    platformKey.Close()
                End If
            Next

            If Not platformKey Is Nothing Then
                ' Variables are left unexpanded here so that ExpandEnvironmentVariables can apply
                ' the (x86) rewrite first.
                ret = platformKey.GetValue(String.Empty, Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames).ToString()
                ret = ExpandEnvironmentVariables(ret)
                DebugHelpers.Trace(2, "  Chave do registro ""{0}\{1}"" encontrada, contendo o valor ""{2}""", registryKeyName, platformKey.Name, ret)
                platformKey.Close()
            Else
                DebugHelpers.Trace(2, "  Nem ""<n>\win32"" ou ""<n>\win64"" subchave encontrada")
            End If
            registryKey.Close()

            If Not String.IsNullOrEmpty(ret) Then
                ' The path is tested as registered, then lowercased so the lowercase patterns in the
                ' Replace calls below can match. "C:\Windows\System32\a.ocx" becomes "c:\windows\SysWOW64\a.ocx".
                Dim ret1 = DropTypelibNumber(ret).ToLower()
                If File.Exists(DropTypelibNumber(ret)) Then
                    DebugHelpers.Trace(2, "  Retornando ""{0}"" (arquivo existe)", ret)
                    Return ret
                Else
                    'Program Files -> Program Files (x86)
                    If Environment.Is64BitProcess Then
                        ret1 = ret1.Replace("\program files\", "\Program Files (x86)\")
                        If File.Exists(ret1) Then
                            DebugHelpers.Trace(2, "  Retornando ""{0}"" (arquivo existe)", ret1 & typeLibNumber)
                            Return ret1 & typeLibNumber
                        End If
                    End If
                    ' The SysWOW64 attempt also runs in a 32-bit process.
                    ret1 = ret1.Replace("\system32\", "\SysWOW64\") 'System32 -> \SysWOW64
                    If File.Exists(ret1) Then
                        DebugHelpers.Trace(2, "  Retornando ""{0}"" (arquivo existe)", ret1 & typeLibNumber)
                        ' This path is returned lowercased, with the typelib number appended
                        ' again.
                        Return ret1 & typeLibNumber
                    End If
                End If
            End If
        End If

        ' if Typelib not registered, but is full path ...(File.Exists(fileName))
        If Path.IsPathRooted(fileName) Then
            Dim ret1 = DropTypelibNumber(fileName).ToLower()
            If File.Exists(DropTypelibNumber(fileName)) Then
                Return fileName
            End If

            'System32 -> \SysWOW64
            ret1 = ret1.Replace("\system32\", "\SysWOW64\")
            If File.Exists(ret1) Then
                DebugHelpers.Trace(2, "  Retornando ""{0}"" (arquivo existe)", ret1 & typeLibNumber)
                Return ret1 & typeLibNumber
            End If

        ElseIf fileName IsNot Nothing AndAlso fileName.StartsWithChar("."c) Then
            ' Relative paths starting with '.' are resolved against the project folder.
            Dim ret1 = Path.Combine(projectPath, DropTypelibNumber(fileName))
            If File.Exists(ret1) Then
                DebugHelpers.Trace(2, "  Retornando ""{0}"" (arquivo '{1}' existe)", Path.Combine(projectPath, fileName), ret1)
                Return Path.Combine(projectPath, fileName)
            End If
        End If

        Dim tryName As String
        ' A rooted fileName makes Path.Combine return it unchanged, so this then retests the same
        ' file.
        tryName = Path.Combine(Environment.SystemDirectory, DropTypelibNumber(fileName))
        If File.Exists(tryName) Then
            Return tryName & typeLibNumber
        End If

        'Native x64 system. Try to use SysWOW64
        Dim tryname1 As String = tryName.ToLower().Replace("\system32\", "\SysWOW64\")
        If File.Exists(tryname1) Then
            DebugHelpers.Trace(2, Resources.TraceReturning, tryname1 & typeLibNumber)
            Return tryname1 & typeLibNumber
        End If


        If Not String.IsNullOrEmpty(projectPath) Then
            tryName = ParseHelpers.CombinePath(projectPath, DropTypelibNumber(fileName))
            If File.Exists(tryName) Then
                DebugHelpers.Trace(2, Resources.TraceReturning, tryName & typeLibNumber)
                Return tryName & typeLibNumber
            End If
        End If

        If Not prj Is Nothing Then
            'This funcionality is needed to fix some bad designed projects like the one depicted below.
            '...\MMC\MMC\Auxiliar\VB.OCX
            Dim registeredTypeLibKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(OutputCode.FormatString("TypeLib\{§0}", guid))
            If registeredTypeLibKey IsNot Nothing Then
                Dim versions As String() = registeredTypeLibKey.GetSubKeyNames()
                registeredTypeLibKey.Close()
                If (versions IsNot Nothing) AndAlso (versions.Length > 0) Then
                    Dim lastVersion As String = versions(versions.Length - 1)
                    DebugHelpers.Trace(2, Resources.TraceTryingFindMostRecentOCX)
                    ' Passing Nothing for prj stops a further level of recursion, so only one
                    ' retry is made, using the last registered version.
                    Dim libNameFound As String = GetTypeLibFileName(fileName, guid, lastVersion, lcid, projectPath, piaDisplayName, Nothing)
                    If libNameFound IsNot Nothing Then
                        prj.Solution.LogWarning(ParserMessageCategory.TypeLibWarning, Resources.DifferentLibraryVersionUsed, fileName, version, lastVersion)
                        DebugHelpers.Trace(2, Resources.TraceReturningOCX, libNameFound)
                        Return libNameFound
                    End If
                End If
            End If
        End If

        DebugHelpers.Trace(2, Resources.TraceReturningNothing)
        Return Nothing
    End Function

    Private Shared Function GetTypeLibNumber(fileName As String) As String
        'File can have a trailing '\<#>
        Dim result = System.Text.RegularExpressions.Regex.Match(fileName, "\\\d$")
        If result.Success Then
            Return result.Value
        End If
        Return String.Empty
    End Function


    Public Function HasNetEquivalent() As Boolean
        'If there's no filename it's a source project
        Return (FileName Is Nothing) OrElse
               (ReferencedProject IsNot Nothing) OrElse
               TranslateHelpers.IsKnownTypeLibrary(Name, False)
    End Function
End Class
