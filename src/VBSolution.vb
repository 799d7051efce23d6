' Holds one Visual Basic solution, either a group file or a lone project file, and drives its
' migration as a series of passes over the whole solution. Parse reads the file and builds the
' VBProject list. Process runs the analysis passes over every project in lockstep, Convert marks
' disposable types and renders the .sln text, and Write clears the output folder and writes
' projects, support DLLs and the solution file; each later step uses what the earlier ones
' produced. Progress is counted in weighted units kept in ProgressSize and ProgressValue and
' reported, with a cancel option, through the ParserProgress event. Every logged message is kept
' in _messages and raised through ParseMessage, and CompileSolution builds the output and turns
' the build log into CompileError records.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports VBLibrary

<DebuggerDisplay("{Name}")>
Public Class VBSolution
    Private ReadOnly _fileName As String
    Private ReadOnly _filePath As String
    Private ReadOnly _messages As New List(Of ParserMessage)
    Private ReadOnly _name As String
    ''' <summary>
    ''' Multipliers per progress step: index 0 scales reference weights and indexes 1 to 3 scale the
    ''' three per-item steps. With {10,1,1,1}, an item of 2000 characters adds 2000 × 3 = 6000 units
    ''' to ProgressSize, and a reference with 50 types adds 50 × 10 = 500.
    ''' </summary>
    Private ReadOnly _processWeights As Single() = {10, 1, 1, 1}
    Private ReadOnly _symbol As VBSymbol
    Private _lineCount As Integer
    Private _outputPath As String

    Public Shared RenameEngine As RenameEngine
    Public ReadOnly Projects As New List(Of VBProject)
    ''' <summary>
    ''' Maps a destination file name (key) to the source file path (value). Process clears it at the
    ''' start of each run, and CopySupportDLLs copies its entries into the References folder during
    ''' Write.
    ''' </summary>
    Public ReadOnly SupportDLLs As New Dictionary(Of String, String)

    Public Event ParseMessage(sender As Object, e As ParseMessageEventArgs)
    Public Event ParserProgress(sender As Object, e As ParserProgressEventArgs)

    Public FileText As String
    Public ForcedProjectReferences As New StringDictionary(Of String) ' Key is the PathName, Value is the friendly file path like:
    ' ..\..\VBSourceCode\Tradutor\src  etc
    Public HasExcludedMethodBody As Boolean
    Public SolutionFileText As String
    Public UserCanceled As Boolean
    Friend ReadOnly Locker As New Object
    Friend ReadOnly MethodOverloads As New Dictionary(Of VBSymbol, List(Of ArgumentType()))
    ''' <summary>
    ''' ProgressSize is the total of weighted units, filled by InitializeTotalSize on the first
    ''' weighted AdvanceProgress call; ProgressValue is the running total those calls add to.
    ''' </summary>
    Friend ProgressSize As Single
    Friend ProgressValue As Single
    Private _sccFileText As String
    Private _sccSettings As String

    ''' <summary>
    ''' Name is the file name without extension and FilePath is its directory, e.g. C:\src\App.vbg
    ''' gives Name App and FilePath C:\src. The output path stays unset until Parse.
    ''' </summary>
    Public Sub New(fileName As String)
        _name = Path.GetFileNameWithoutExtension(fileName)
        _fileName = fileName
        _filePath = Path.GetDirectoryName(fileName)
        _symbol = New VBSymbol(_name, SymbolKind.Solution, Me)
        RenameEngine = Nothing
    End Sub

    ''' <summary>
    ''' Checks the escape key, then raises ParserProgress with the percentage done, clamped to 100,
    ''' e.g. ProgressValue 3250 of ProgressSize 6500 reports 50. A handler's Cancel becomes a
    ''' UserCanceledException, which Process and Convert catch; otherwise the method returns True.
    ''' </summary>
    Friend Function AdvanceProgress() As Boolean
        CheckEscapeKeyIsPressed(0)
        Dim percentage As Integer = Math.Min(CInt(ProgressValue * 100 / ProgressSize), 100)
        Dim args As New ParserProgressEventArgs(percentage)
        RaiseEvent ParserProgress(Me, args)
        If args.Cancel Then Throw New UserCanceledException("Conversão abortada pelo usuário. ")
        Return True
    End Function

    ''' <summary>
    ''' Adds the item's weight (its text length) times the step's multiplier, so progressStep must
    ''' be 0 to 3. The total is computed on the first call, from the projects loaded at that time.
    ''' </summary>
    Friend Function AdvanceProgress(prjItem As VBProjectItem, progressStep As Integer) As Boolean
        If ProgressSize = 0 Then
            InitializeTotalSize()
        End If
        ProgressValue += prjItem.ProcessWeight * _processWeights(progressStep)
        Return AdvanceProgress()
    End Function

    ''' <summary>
    ''' A reference always uses the index-0 multiplier, the same one IncludeReferenceWeight used
    ''' when adding it to the total, so a processed reference adds back exactly its share.
    ''' </summary>
    Friend Function AdvanceProgress(prjRef As VBProjectReference, progressStep As Integer) As Boolean
        If ProgressSize = 0 Then
            InitializeTotalSize()
        End If
        ProgressValue += prjRef.ProcessWeight * _processWeights(0)
        Return AdvanceProgress()
    End Function

    Public Sub Analyze()
        For Each prj In Projects
            prj.ParseStatements()
        Next
    End Sub

    ''' <summary>
    ''' Logs and then throws when two projects produce an output binary with the same file name.
    ''' Names are compared without their folders, so C:\a\App.exe and C:\b\App.exe clash.
    ''' </summary>
    Private Sub CheckDuplicatedBinaryOutput()
        ' permite apenas um binário de saída por solução, pois o recurso de
        ' converter a solução to projeto (app.exe) não está implementado.
        Dim outputs As New StringDictionary(Of VBProject)
        For Each prjFile In Projects
            Dim fileName = System.IO.Path.GetFileName(prjFile.OutputExeFile)
            If outputs.ContainsKey(fileName) Then
                LogException(ParserMessageCategory.ParsingError, My.Resources.CannotConvertDuplicatedBinaryOutput, fileName)
                Throw New Exception(My.Resources.CannotConvertDuplicatedBinaryOutput)
            Else
                outputs.Add(fileName, prjFile)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Compiles the converted projects using the VB compiler that comes with Visual Studio. 
    ''' </summary>
    ''' <param name="projectName">If empty compiles all the projects, otherwise compiles only the given project.</param>
    ''' <param name="compiledProjects"></param>
    ''' <param name="failedProjects"></param>
    ''' <param name="errorCount"></param>
    ''' <param name="warningCount"></param>
    ''' <returns>An array with all compile errors. If this array is empty the compilation was successful.</returns>
    Public Function CompileSolution(projectName As String,
                                    Optional ByRef compiledProjects As Integer = 0,
                                    Optional ByRef failedProjects As Integer = 0,
                                    Optional ByRef errorCount As Integer = 0,
                                    Optional ByRef warningCount As Integer = 0) As CompileError()

        ' FindVisualStudioPath is called here and again when the process starts. An empty result
        ' stops the build before any log file is deleted.
        If FindVisualStudioPath().Length = 0 Then Throw New Exception("Não foi possível executar o Microsoft Visual Studio")

        ' The log goes to the user's application-data folder as "Build <solution name>.txt", or as
        ' "Build <name> <project>.txt" when one project is built. Any old log is deleted first, so
        ' a stale log is never parsed.
        Dim logFilePath = Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "Build " & Name & ".txt")
        If File.Exists(logFilePath) Then File.Delete(logFilePath)
        ' After String.Format, the arguments read like "C:\src_NET\App.sln" /build debug /out
        ' "<log path>". When a project name is given, /project <name> follows.
        Dim args = """{0}"" /build debug /out ""{1}"""
        If Not String.IsNullOrEmpty(projectName) Then
            args &= " /project " & projectName
            logFilePath = logFilePath.Replace(".txt", " " & projectName & ".txt")
        End If
        args = String.Format(args, OutputFile, logFilePath)
        ' Blocks until the build process exits, because the log file is read right after.
        System.Diagnostics.Process.Start(New ProcessStartInfo(FindVisualStudioPath(), args) With {.CreateNoWindow = True}).WaitForExit()

        ' Log da compilação:
        Dim regexCompileErrors As New Regex("^(\d+>)?(?<location>.*?)\s:\s((?<error>error)|(?<warning>warning))\s.*?:\s(?<description>.*?)$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        Dim buildText = My.Computer.FileSystem.ReadAllText(logFilePath, Encoding.Default)
        ' Split the text to obtain the projects
        Dim projectSections = Regex.Split(buildText, "(\d+>)?------ .+?: .+?: ")
        Dim errors As New List(Of CompileError)

        ' Item(0) may contains a leading text
        For Each section In projectSections
            If section.Trim.Length = 0 Then Continue For
            ' A typical project item in the array is:
            ' Tradutor, Debug|Any CPU
            '1>c:\tempo\vbmigration\source\tradutor_net\src\class1.vb(6) : warning BC42006: Versão da lógica de inferência de tipo escolhida não é reconhecida, Após a compilação de versão 3.5, Por padrão usado.
            If Not section.ContainsChar(","c) Then Continue For
            ' The project name is everything before the first comma, e.g. "Tradutor" from
            ' "Tradutor, Debug|Any CPU".
            Dim prjToken = section.Substring(0, section.IndexOf(","c))
            Dim errorMatches = regexCompileErrors.Matches(section)
            For Each errMatch As Match In errorMatches
                Dim newError As New CompileError
                newError.Project = prjToken
                newError.Location = errMatch.Groups("location").Value.Trim
                newError.Description = errMatch.Groups("description").Value.Trim
                ' errorCount and warningCount are added to, not reset, so a caller passing
                ' non-zero values gets running totals.
                If errMatch.Groups("error").Length > 0 Then
                    newError.Type = "error"
                    errorCount += 1
                Else
                    newError.Type = "warning"
                    warningCount += 1
                End If
                ' Splits a trailing "(line)" off the location: "c:\...\class1.vb(6)" becomes
                ' Location "class1.vb" and Line "6". Locations without it keep their full text and
                ' an empty Line.
                Dim mc As Match = Regex.Match(newError.Location, "(?<filepath>.*?)\((?<line>\d+?)\)$")
                If mc.Success Then
                    newError.Location = Path.GetFileName(mc.Groups("filepath").Value)
                    newError.Line = mc.Groups("line").Value
                End If
                errors.Add(newError)
            Next
        Next
        ' adiciona os projetos que foram executados com êxito:
        Dim matchCount = Regex.Match(buildText, "(\d+>)?==========.+?(?<successful>\d+).+?(?<failed>\d+).+?(?<skipped>\d+).+?==========",
                        RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Compiled)
        ' Takes the first three numbers on the "==========" summary line in order. For "==========
        ' Build: 3 succeeded, 1 failed, 2 skipped ==========", compiledProjects becomes 3 + 2 = 5
        ' and failedProjects becomes 1. CInt of an empty group throws, so the log must contain
        ' this line.
        compiledProjects = CInt(matchCount.Groups("successful").Value) + CInt(matchCount.Groups("skipped").Value)
        failedProjects = CInt(matchCount.Groups("failed").Value)
        Return errors.ToArray
    End Function

    Public Sub Convert()
        Try
            ' Runs before any project converts, so each project sees the final Disposable flags of
            ' types in every project.
            UpdateDisposableModifiers()
            For Each prj In Projects
                prj.Convert()
            Next
            ' Kept in SolutionFileText for Write, which writes it to OutputFile.
            SolutionFileText = GenerateSolutionFile()
            ExtenderManager.Notify(OperationType.SolutionConvertCompleted, Me, Nothing, Nothing, Nothing, Nothing, Nothing)
        Catch ex As UserCanceledException
            LogException(ParserMessageCategory.UserAbortedError, ex.Message & My.Resources.ReloadSolutionBeforeReconversion)
            UserCanceled = True
        End Try
    End Sub

    ''' <summary>
    ''' Copies each support DLL into OutputPath\References. It skips assemblies in the global
    ''' assembly cache or in known folders, files already at their destination, and sources that are
    ''' the destination itself. Failures are logged and the loop moves on.
    ''' </summary>
    Private Sub CopySupportDLLs()
        For Each entry In SupportDLLs
            Dim sourceFile = entry.Value

            ' source file could be physically located in .NET framework or known folder and this may also
            ' avoid the file to be copied again, even if the destination filename is different
            Dim destFile = entry.Key

            ' Não copia se for uma assembly conhecida ( framework ou reference assembly folder )
            If IsDllFile(sourceFile) Then
                Dim sourceAsm = AssemblyLoader.LoadFile(sourceFile, False, False)
                If sourceAsm IsNot Nothing Then
                    If sourceAsm.GlobalAssemblyCache Then Continue For
                    If FindAssemblyInKnownPaths(sourceAsm.GetName.FullName, False) IsNot Nothing Then Continue For
                Else
                    If FindFileInKnownPaths(sourceFile, True) IsNot Nothing Then Continue For
                End If
            End If

            ' Only the key's file name is kept, so two keys with the same name in different
            ' folders map to one destination. The second of them is then skipped by the
            ' File.Exists check.
            destFile = GetFileNameInSupportDLLFolder(destFile)
            If sourceFile = destFile Then Continue For
            If File.Exists(destFile) Then Continue For

            ' If destination is "App.Name.Exe" then file will be copied as "OutputPath\App.Name.Exe"
            ' otherwise (most common case) it will be copied in the "References" subfolder of the new project
            Dim destPath = Path.GetDirectoryName(destFile)
            ' A failed directory creation is logged, but the copy is still attempted, so its
            ' failure is logged too.
            Try
                If Not Directory.Exists(destPath) Then
                    Directory.CreateDirectory(destPath)
                End If
            Catch
                LogException(ParserMessageCategory.WriteError, My.Resources.CannotCreateDirectory1, destPath)
            End Try
            If Not TranslateHelpers.FileCopy(sourceFile, destFile) Then
                LogException(ParserMessageCategory.WriteError, My.Resources.CannotCopyFileToDirectory, sourceFile, destPath)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the embedded Solution.sln.txt template with one Project entry and four configuration
    ''' lines per project. PostProcessCode then runs over the whole text once for each project
    ''' symbol.
    ''' </summary>
    Private Function GenerateSolutionFile() As String
        Dim fileText = ResourceUtils.GetManifestResourceFile("Solution.sln.txt")

        Dim projectList As String = String.Empty
        Dim projectConfig As String = String.Empty

        ' Generates this entry (but omits projects that are not converted):
        '       Project("{FAE04EC0-301F-11D3-BF4B-00C04F79EFBC}") = "Solution", "..\..\..\Tradutor\Solution.vbproj", "{BA3C2A27-77B1-43DC-B441-08E5671D2251}"  <-- Those projects must be removed!
        '       EndProject
        '       Project("{F184B08F-C81C-45F6-A57F-5ABD9991F28F}") = "Components", "Components\Components.vbproj", "{3CA9BA2D-6FC9-43CB-B6EA-BE26257F72DC}"
        '       EndProject
        '       Project("{E24C65DC-C8FF-4034-A711-336919C64CCC}") = "Utils", "..\Utils\Utils.vcxproj", "{7BDFF94F-E486-43D0-ACFD-EDC8C48C35A0}" <-- Those projects must be removed!
        '       EndProject
        '       Project("{E24C65DC-C8FF-4034-A711-336919C64CCC}") = "CriarInstrumentacao", "..\Logger\CriarInstrumentacao\CriarInstrumentacao.vcxproj", "{F74069C7-9BF0-4ABC-85DF-F17DDCC780D9}" <-- Those projects must be removed!
        '       EndProject

        ' Generates this entry (But omits projects that are not converted):
        '
        '       Global
        '               GlobalSection(SolutionConfigurationPlatforms) = preSolution
        '                       Debug|Any CPU = Debug|Any CPU
        '                       Release|Any CPU = Release|Any CPU
        '               EndGlobalSection
        '               GlobalSection(ProjectConfigurationPlatforms) = postSolution
        '                       {BA3C2A27-77B1-43DC-B441-08E5671D2251}.Debug|Any CPU.ActiveCfg = Debug|Any CPU  <-- Those projects must be removed!
        '                       {BA3C2A27-77B1-43DC-B441-08E5671D2251}.Debug|Any CPU.Build.0 = Debug|Any CPU <-- Those projects must be removed!
        '                       {BA3C2A27-77B1-43DC-B441-08E5671D2251}.Release|Any CPU.ActiveCfg = Release|Any CPU <-- Those projects must be removed!
        '                       {BA3C2A27-77B1-43DC-B441-08E5671D2251}.Release|Any CPU.Build.0 = Release|Any CPU <-- Those projects must be removed!
        '                       {3CA9BA2D-6FC9-43CB-B6EA-BE26257F72DC}.Debug|Any CPU.ActiveCfg = Debug|Any CPU
        '                       {3CA9BA2D-6FC9-43CB-B6EA-BE26257F72DC}.Debug|Any CPU.Build.0 = Debug|Any CPU
        '                       {3CA9BA2D-6FC9-43CB-B6EA-BE26257F72DC}.Release|Any CPU.ActiveCfg = Release|Any CPU
        '                       {3CA9BA2D-6FC9-43CB-B6EA-BE26257F72DC}.Release|Any CPU.Build.0 = Release|Any CPU
        '               EndGlobalSection
        '       EndGlobal
        Dim outputPrjPath = Path.GetDirectoryName(OutputFile) & Path.DirectorySeparatorChar
        ' outputPrjPath ends with a separator, so the prefix test matches whole folders only. With
        ' output C:\src_NET, a project in C:\src_NET\App becomes App\App.vbproj, while one in
        ' C:\src_NET2 keeps its absolute path.
        For Each prj In Projects
            Dim prjFileName = prj.OutputProjectFile
            ' Path must be relative or file will be deleted after conversion
            ' The .sln is read by Visual Studio, so the relative path is written with "\".
            If (Path.GetDirectoryName(prjFileName) & Path.DirectorySeparatorChar).StartsWith(outputPrjPath, StringComparison.Ordinal) Then
                prjFileName = prjFileName.Substring(outputPrjPath.Length).Replace(Path.DirectorySeparatorChar, "\"c)
            End If
            ' Every project entry uses the same fixed project-type GUID plus its own prj.Guid,
            ' which is also the key of its configuration lines below.
            projectList &= FormatCode("Project(""{§3}"") = ""§0"", ""§1"", ""{§2}""§nEndProject§n",
                                      prj.NetName, prjFileName, prj.Guid, "F184B08F-C81C-45F6-A57F-5ABD9991F28F")

            ' Each line is indented by two tabs and maps both Debug and Release to Any CPU, for
            ' activation and for build.
            projectConfig &= FormatCode("§1§1{§0}.Debug|Any CPU.ActiveCfg = Debug|Any CPU§n" &
                                            "§1§1{§0}.Debug|Any CPU.Build.0 = Debug|Any CPU§n" &
                                            "§1§1{§0}.Release|Any CPU.ActiveCfg = Release|Any CPU§n" &
                                            "§1§1{§0}.Release|Any CPU.Build.0 = Release|Any CPU§n",
                                        prj.Guid, ControlChars.Tab)
        Next

        ' Supplies the values for the template's ProjectList, ProjectConfig and SccSettings
        ' placeholders.
        Dim fields As New Dictionary(Of String, String) From {{"ProjectList", projectList},
                                                              {"ProjectConfig", projectConfig},
                                                              {"SccSettings", _sccSettings}}
        fileText = ReplacePlaceholders(fileText, fields)
        For Each prj In Projects
            fileText = PostProcessCode(fileText, prj.Symbol, True, False)
        Next
        Return fileText
    End Function

    ''' <summary>
    ''' Produces one line per logged message, in logging order, as "[Kind] text".
    ''' </summary>
    Public Function GetActivityLogText() As String
        Dim result As New StringBuilder
        For Each msg In _messages
            result.AppendFormat("[{0}] {1}", msg.Kind, msg.GetMessageText(True))
            result.AppendLine()
        Next
        Return result.ToString
    End Function

    ''' <summary>
    ''' Only the file name of destFile is kept: any path maps to OutputPath\References\&lt;name&gt;.
    ''' </summary>
    Friend Function GetFileNameInSupportDLLFolder(destFile As String) As String
        Return CombinePath(CombinePath(OutputPath, "References"), Path.GetFileName(destFile))
    End Function

    ''' <summary>
    ''' Returns the first project whose Name matches by EqualStrings, or Nothing when none does.
    ''' </summary>
    Public Function GetProjectByName(projectName As String) As VBProject
        For Each prjFile In Projects
            If EqualStrings(projectName, prjFile.Name) Then Return prjFile
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Merges each project's groups by key, concatenating their lists. Project A {W1: 2 items} and
    ''' project B {W1: 1, W2: 3} give {W1: 3, W2: 3}.
    ''' </summary>
    Public Function GetWarningGroups(Optional filter As WarningKind = WarningKind.All) As Dictionary(Of String, List(Of VBWarning))
        Dim result As New Dictionary(Of String, List(Of VBWarning))
        For Each prjFile In Projects
            For Each entry In prjFile.GetWarningGroups(filter)
                Dim warningList As List(Of VBWarning) = Nothing
                If Not result.TryGetValue(entry.Key, warningList) Then
                    warningList = New List(Of VBWarning)
                    result.Add(entry.Key, warningList)
                End If
                warningList.AddRange(entry.Value)
            Next
        Next
        Return result
    End Function

    Public Function GetWarnings(Optional filter As WarningKind = WarningKind.All) As VBWarning()
        Dim result As New List(Of VBWarning)
        For Each prjFile In Projects
            result.AddRange(prjFile.GetWarnings(filter))
        Next
        Return result.ToArray
    End Function

    ''' <summary>
    ''' The weight is the number of types exposed by a type library's interop assembly or by a
    ''' referenced library. Other reference kinds weigh 0, so they never move the progress value.
    ''' </summary>
    Private Sub IncludeReferenceWeight([ref] As VBProjectReference)
        Dim weight As Single
        If [ref].Kind = ProjectReferenceKind.TypeLib Then
            weight = GetAssemblyTypes([ref].InteropAssembly, False).Length
        ElseIf [ref].Kind = ProjectReferenceKind.VBLibrary Then
            weight = GetTypesInLibrary([ref].Name).Length
        End If
        [ref].ProcessWeight = weight
        ProgressSize += [ref].ProcessWeight * _processWeights(0)
    End Sub

    ''' <summary>
    ''' Items add their weight times the sum of steps 1 to 3, which is the most the three item steps
    ''' can add back. References add their weight times step 0.
    ''' </summary>
    Private Sub InitializeTotalSize()
        Dim factor = _processWeights(1) + _processWeights(2) + _processWeights(3)
        For Each prj In Projects
            ' A project's references are weighed on parallel threads unless
            ' MigrationFixes.SingleThreaded is set, in which case they are weighed one by one.
            If Not MigrationFixes.SingleThreaded Then
                ' alguns métodos tem tarefas demoradas que processam em paralelo
                ' e que inclusive podem ser executadas repetidas vezes, como visto 
                ' em CodeTransformations 
                Parallel.ForEach(prj.ProjectReferences, AddressOf IncludeReferenceWeight)
            Else
                For Each [ref] In prj.ProjectReferences
                    IncludeReferenceWeight([ref])
                Next
            End If
            For Each prjItem In prj.ProjectItems
                ' An item's weight is the length of its source text, so a 2000-character file
                ' counts 2000 per unit of multiplier.
                prjItem.ProcessWeight = prjItem.FileText.Length
                ProgressSize += prjItem.ProcessWeight * factor
            Next
        Next
    End Sub

    ''' <summary>
    ''' Resets ProgressValue but keeps ProgressSize, so this pass is measured against the total
    ''' computed earlier.
    ''' </summary>
    Public Sub InsertTraceCode()
        ProgressValue = 0
        For Each prj In Projects
            prj.InsertTraceCode()
        Next
    End Sub

    ''' <summary>
    ''' True only when every project is up to date; a solution with no projects counts as up to
    ''' date.
    ''' </summary>
    Public Function IsUpToDate() As Boolean
        For Each prj In Projects
            If Not prj.IsUpToDate() Then Return False
        Next
        Return True
    End Function

    Public Function LogException(category As ParserMessageCategory, format As String, ParamArray args() As Object) As ParserMessage
        Return LogMessage(ParserMessageKind.Exception, category, format, args)
    End Function

    Public Function LogInfo(format As String, ParamArray args() As Object) As ParserMessage
        'solution level info can't be removed, so category setting is meaningless
        Return LogMessage(ParserMessageKind.Info, ParserMessageCategory.Info, format, args)
    End Function

    ''' <summary>
    ''' Traces, stores and raises each message. The handler's Cancel flag is copied back onto the
    ''' message, so the caller can read it from the returned value.
    ''' </summary>
    Private Function LogMessage(msg As ParserMessage) As ParserMessage
        DebugHelpers.Trace(msg.MinimumTraceLevel, msg.GetMessageText(False))
        _messages.SafeAdd(msg)
        Dim eventArgs As New ParseMessageEventArgs(msg)
        RaiseEvent ParseMessage(Me, eventArgs)
        msg.Cancel = eventArgs.Cancel
        Return msg
    End Function

    ''' <summary>
    ''' The text is formatted before the message is built, and the message is created with no source
    ''' location.
    ''' </summary>
    Private Function LogMessage(kind As ParserMessageKind, category As ParserMessageCategory, format As String, ParamArray args() As Object) As ParserMessage
        Dim text = FormatString(format, args)
        Dim msg As New ParserMessage(kind, text, Nothing, category)
        Return LogMessage(msg)
    End Function

    Public Function LogWarning(category As ParserMessageCategory, format As String, ParamArray args() As Object) As ParserMessage
        Return LogMessage(ParserMessageKind.Warning, category, format, args)
    End Function

    Public Sub Parse()
        ' Sets en-US for all threads first, so that formatting and parsing follow one culture
        ' whatever the machine's settings.
        SetCurrentCulture()
        ' The output folder sits beside the source folder with "_NET" appended. For
        ' C:\src\App.vbg, OutputPath is C:\src_NET and each project goes to C:\src_NET\<project
        ' name>.
        _outputPath = FilePath & "_NET"
        FileText = ReadTextFile(FileName, True)
        ExtenderManager.Notify(OperationType.SolutionRead, Me, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Blank lines are dropped, so fileLines(0) is the first non-blank line.
        Dim fileLines = FileText.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' A group file lists one project per "Project=" or "StartupProject=" line, with paths
        ' relative to the group's folder. Lines with other keys or with more than one "=" are
        ' ignored. Any other file is treated as a single project file.
        If EqualStrings(fileLines(0), "VBGROUP 5.0") Then
            ' - load the text of each project, add them to the solution
            For lineIndex = 1 To fileLines.Length - 1
                Dim parts = fileLines(lineIndex).Split("="c)
                If parts.Length = 2 AndAlso IsAnyOf(parts(0), "Project", "StartupProject") Then
                    ' create the project and add it to the list
                    Dim prjFile As New VBProject(CombinePath(FilePath, parts(1)), Me)
                    prjFile.Parse()
                    ' Is this project the startup project?
                    If EqualStrings(parts(0), "startupproject") AndAlso Projects.Count > 0 Then
                        Projects.Insert(0, prjFile)
                    Else
                        Projects.Add(prjFile)
                    End If
                End If
            Next
        Else
            Dim prjFile As New VBProject(FileName, Me)
            prjFile.Parse()
            Projects.Add(prjFile)
        End If
        ' Runs after all projects exist, because it gives each one its own subfolder.
        UpdateProjectsOutputPath(OutputPath)
        ExtenderManager.Notify(OperationType.SolutionParsed, Me, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Each pass runs over every project before the next pass begins: statements, duplicate-output
    ''' check, cross-project reference symbols, symbol types, then expressions. Extenders are
    ''' notified after each pass.
    ''' </summary>
    Public Sub Process()
        FlushEscapeKey()
        Try
            SupportDLLs.Clear()

            For Each prjFile In Projects
                prjFile.ApplyPositionalPragmas()
                prjFile.CreateReferenceSymbols()
                prjFile.ParseStatements()
            Next
            ExtenderManager.Notify(OperationType.SolutionParseStatementsCompleted, Me, Nothing, Nothing, Nothing, Nothing, Nothing)

            CheckDuplicatedBinaryOutput()

            For Each prjFile In Projects
                prjFile.CreateProjectReferenceSymbols()
            Next
            ExtenderManager.Notify(OperationType.SolutionCreateProjectReferencesCompleted, Me, Nothing, Nothing, Nothing, Nothing, Nothing)

            For Each prj In Projects
                prj.ResolveSymbolTypes()
            Next
            ExtenderManager.Notify(OperationType.SolutionResolveSymbolTypesCompleted, Me, Nothing, Nothing, Nothing, Nothing, Nothing)

            For Each prj In Projects
                prj.ParseExpressions()
            Next
            ExtenderManager.Notify(OperationType.SolutionParseExpressionsCompleted, Me, Nothing, Nothing, Nothing, Nothing, Nothing)
        Catch ex As UserCanceledException
            LogException(ParserMessageCategory.UserAbortedError, ex.Message & My.Resources.ReloadSolutionBeforeReconversion)
            UserCanceled = True
        End Try
    End Sub

    Friend Sub ProcessApplyRenameRules(pragma As VBPragma)
        Dim fileName = pragma.Arguments(0)
        RenameEngine = VBMigration.RenameEngine.Load(fileName)
        If RenameEngine Is Nothing Then
            LogException(ParserMessageCategory.PragmaError, My.Resources.CannotLoadRenameEngine, VBMigration.RenameEngine.GetFileName(fileName))
        End If
    End Sub

    Public Sub RemoveTraceCode()
        For Each prj In Projects
            prj.RemoveTraceCode()
        Next
    End Sub

    Public Sub RunWarningReport(filter As WarningKind)
        RunWarningReport(filter, "http://www.conversionhelp.example/messages.aspx")
    End Sub

    ''' <summary>
    ''' Builds "key*count" pairs joined by "-", e.g. "W1*3-W2*3". Nothing happens when there are no
    ''' warnings, and the report is opened only in developer mode.
    ''' </summary>
    Public Sub RunWarningReport(filter As WarningKind, baseUrl As String)
        Dim codes As String = String.Empty
        For Each entry In GetWarningGroups(filter)
            If codes.Length > 0 Then codes &= "-"
            codes &= FormatCode("§0*§1", entry.Key, entry.Value.Count)
        Next
        If codes.Length = 0 Then Return
        If MigrationFixes.DeveloperMode Then System.Diagnostics.Process.Start(baseUrl & "?codes=" & codes)
    End Sub

    ''' <summary>
    ''' Sets the current and UI culture for this thread, and the defaults for threads created later.
    ''' </summary>
    Private Sub SetCurrentCulture()
        Dim cultureInfo As New Globalization.CultureInfo("en-US")
        Globalization.CultureInfo.DefaultThreadCurrentCulture = cultureInfo
        Globalization.CultureInfo.DefaultThreadCurrentUICulture = cultureInfo
        Threading.Thread.CurrentThread.CurrentCulture = cultureInfo
        Threading.Thread.CurrentThread.CurrentUICulture = cultureInfo
    End Sub

    ''' <summary>
    ''' Any sweep that sets a flag triggers another full sweep, so types checked before a later
    ''' change are checked again. The loop ends because flags are only ever set, never cleared, and
    ''' the set of types is finite.
    ''' </summary>
    Private Sub UpdateDisposableModifiers()
        ' search all disposable classes, to include the Disposable modifier
        Dim somethingChanged As Boolean
        Do
            somethingChanged = False
            For Each prj In Projects
                For Each prjItem In prj.ProjectItems
                    ' Modules are never marked. Among items, only classes also get
                    ' ImplementsIDisposable.
                    If prjItem.Kind = ProjectItemKind.Module Then Continue For
                    Dim itemSymbol = prjItem.Symbol
                    If Not itemSymbol.TestModifiers(SymbolModifiers.Disposable) AndAlso itemSymbol.RequiresVariablesCleanUp Then
                        itemSymbol.SetModifiers(SymbolModifiers.Disposable)
                        If prjItem.Kind = ProjectItemKind.Class Then prjItem.ImplementsIDisposable = True
                        somethingChanged = True
                    End If
                    ' if a nested type is disposable, then the container type also is disposable.  
                    For Each itemType In itemSymbol.Symbols
                        If itemType.Kind = SymbolKind.Type AndAlso Not itemType.TestModifiers(SymbolModifiers.Disposable) AndAlso itemType.RequiresVariablesCleanUp Then
                            itemType.SetModifiers(SymbolModifiers.Disposable)
                            somethingChanged = True
                        End If
                    Next
                Next
            Next
        Loop While somethingChanged
    End Sub

    ''' <summary>
    ''' Each project's output folder becomes &lt;path&gt;\&lt;project name&gt;.
    ''' </summary>
    Private Sub UpdateProjectsOutputPath(path As String)
        For Each prj In Projects
            prj.OutputPath = CombinePath(path, prj.Name)
        Next
    End Sub

    ''' <summary>
    ''' Deletes any existing output folder first, so files left from earlier runs are lost. Convert
    ''' must have run, so that SolutionFileText holds the solution text.
    ''' </summary>
    Public Sub Write()
        If Directory.Exists(OutputPath) Then
            LogInfo(My.Resources.RemovingDirectory, OutputPath)
            DirectoryDelete(OutputPath, True, 1)
        Else
            LogInfo(My.Resources.CreatingDirectory, OutputPath)
            Directory.CreateDirectory(OutputPath)
        End If
        For Each prj In Projects
            prj.Write(Nothing)
        Next
        CopySupportDLLs()
        WriteTextFile(OutputFile, SolutionFileText)
        ' The source-control file is written only when _sccFileText holds text.
        If Not String.IsNullOrEmpty(_sccFileText) Then
            WriteTextFile(SccFileName, _sccFileText)
        End If
        ExtenderManager.Notify(OperationType.SolutionWritten, Me, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The encoding defaults to TextFileEncoding(Encoding.UTF8). A write failure is logged and
    ''' reported as False rather than thrown.
    ''' </summary>
    Public Function WriteTextFile(fileName As String, text As String, Optional encodingType As Encoding = Nothing) As Boolean
        If encodingType Is Nothing Then
            encodingType = TextFileEncoding(Encoding.UTF8)
        End If
        LogInfo(My.Resources.Writing, fileName)
        Try
            File.WriteAllText(fileName, text, encodingType)
            Return True
        Catch ex As Exception
            LogException(ParserMessageCategory.WriteError, My.Resources.ErrorWriting, fileName, ex.Message)
            Return False
        End Try
    End Function

    Public ReadOnly Property FileName As String
        Get
            Return _fileName
        End Get
    End Property

    Public ReadOnly Property FilePath As String
        Get
            Return _filePath
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' For example, OutputPath C:\src_NET and Name App give C:\src_NET\App.sln.
    ''' </summary>
    Public ReadOnly Property OutputFile As String
        Get
            Return CombinePath(OutputPath, Name) & ".sln"
        End Get
    End Property

    ''' <summary>
    ''' Setting it also moves every project's output folder beneath the new path.
    ''' </summary>
    Public Property OutputPath As String
        Get
            Return _outputPath
        End Get
        Set(value As String)
            _outputPath = value
            UpdateProjectsOutputPath(value)
        End Set
    End Property

    ''' <summary>
    ''' Same folder and name as OutputFile, with a .vssscc extension.
    ''' </summary>
    Public ReadOnly Property SccFileName As String
        Get
            Return Path.ChangeExtension(OutputFile, ".vssscc")
        End Get
    End Property

    Public ReadOnly Property Symbol As VBSymbol
        Get
            Return _symbol
        End Get
    End Property

    ''' <summary>
    ''' One diagnostic from the build log. Line is text and stays empty when the location has no
    ''' "(n)" suffix.
    ''' </summary>
    Public Class CompileError
        Public Description As String = String.Empty
        Public Line As String = String.Empty
        Public Location As String = String.Empty
        Public Project As String = String.Empty
        Public Type As String = String.Empty
    End Class
End Class
