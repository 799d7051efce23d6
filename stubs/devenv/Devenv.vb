' Stand-in for Visual Studio's devenv.exe in command-line build mode, as VBSolution.CompileSolution starts it:
'     devenv "<sln>" /build <config> /out "<log>" [/project <name>]
' It builds each project listed in the solution with the machine's "dotnet msbuild" (the .NET Framework
' reference assemblies come from Mono) and writes the result to <log> in devenv's log format.
Module Devenv
    Private Const FrameworkPath As String = "/usr/lib/mono/4.8-api"

    Function Main(args As String()) As Integer
        Dim config = "Debug", logFile As String = Nothing, onlyProject As String = Nothing
        For i = 1 To args.Length - 2
            Select Case args(i).ToLowerInvariant()
                Case "/build" : config = args(i + 1)
                Case "/out" : logFile = args(i + 1)
                Case "/project" : onlyProject = args(i + 1)
            End Select
        Next
        config = Char.ToUpperInvariant(config(0)) & config.Substring(1)
        Dim slnDir = Path.GetDirectoryName(Path.GetFullPath(args(0)))
        ' Project("{type}") = "Name", "relative\path.vbproj", "{guid}"; solution folders have no project file.
        Dim projects = Regex.Matches(File.ReadAllText(args(0)), "^Project\(""[^""]*""\)\s*=\s*""(?<name>[^""]*)"",\s*""(?<path>[^""]*proj)""", RegexOptions.Multiline).
            Cast(Of Match)().Where(Function(m) onlyProject Is Nothing OrElse String.Equals(m.Groups("name").Value, onlyProject, StringComparison.OrdinalIgnoreCase)).
            ToDictionary(Function(m) Path.GetFullPath(Path.Combine(slnDir, m.Groups("path").Value.Replace("\"c, "/"c))), Function(m) m.Groups("name").Value)
        ' MSBuild's "file(line,col): error CODE: text [project]"; the file and the line may be missing.
        Dim msbuildLine As New Regex("^\s*(?<file>.*?)(\((?<line>\d+)(,\d+)*\))?\s*:\s*(?<kind>error|warning)\s*(?<code>\w*)\s*:\s*(?<text>.*?)(\s+\[(?<project>[^\]]+)\])?\s*$")
        Dim log As New StringBuilder, n = 0, succeeded = 0, failed = 0
        For Each prj In projects
            n += 1
            log.AppendFormat("{0}>------ Build started: Project: {1}, Configuration: {2} Any CPU ------", n, prj.Value, config).AppendLine()
            Dim psi As New ProcessStartInfo("dotnet", String.Format("msbuild ""{0}"" -nologo -v:q -tl:off -m:1 -nodeReuse:false -p:Configuration={1} -p:Platform=AnyCPU -p:FrameworkPathOverride={2} -p:UseSharedCompilation=false", prj.Key, config, FrameworkPath)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Dim output As String, exitCode As Integer
            Using p = Process.Start(psi)
                output = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                exitCode = p.ExitCode
            End Using
            Dim errors = 0, warnings = 0
            For Each line In output.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Distinct()
                Dim m = msbuildLine.Match(line)
                If Not m.Success Then Continue For
                ' A message of a referenced project that has a section of its own is shown there, not here.
                Dim owner = m.Groups("project").Value
                If owner.Length > 0 AndAlso owner <> prj.Key AndAlso projects.ContainsKey(owner) Then Continue For
                Dim where = m.Groups("file").Value & If(m.Groups("line").Success, "(" & m.Groups("line").Value & ")", "")
                log.AppendFormat("{0}>{1} : {2} {3}: {4}", n, where, m.Groups("kind").Value, m.Groups("code").Value, m.Groups("text").Value).AppendLine()
                If m.Groups("kind").Value = "error" Then errors += 1 Else warnings += 1
            Next
            log.AppendFormat("{0}>{1} - {2} error(s), {3} warning(s)", n, prj.Value, errors, warnings).AppendLine()
            If exitCode = 0 Then succeeded += 1 Else failed += 1
        Next
        log.AppendFormat("========== Build: {0} succeeded, {1} failed, 0 up-to-date, 0 skipped ==========", succeeded, failed).AppendLine()
        File.WriteAllText(logFile, log.ToString(), Encoding.Default)
        Console.Write(log)
        Return If(failed > 0, 1, 0)
    End Function
End Module
