' CompileSolution builds a converted solution with the program named by the VisualStudioPath setting (here the
' devenv stand-in in bin/) and reads devenv's build log back into CompileError items and counts.
Public Class CompileSolutionTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "CompileSolutionTests" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _sol As VBSolution

    Public Sub New()
        Dim bin = Path.GetDirectoryName(GetType(VBSolution).Assembly.Location)
        TranslateHelpers.ApplyApplicationSettings(Path.Combine(bin, "devenv.exe"), Nothing, Nothing)
        _sol = New VBSolution(Path.Combine(_dir, "Grp.vbg")) With {.OutputPath = _dir}
        Dim sln = "Microsoft Visual Studio Solution File, Format Version 12.00" & vbCrLf
        ' Bad: an error with a line and a warning; Lost: a missing source file, an error without a line.
        For Each prj In {({"Bad", "Dim unused As Integer : Dim x As Integer = y", "Module1.vb"}),
                         ({"Good", "Dim x As Integer = 1", "Module1.vb"}),
                         ({"Lost", "", "Gone.vb"})}
            Directory.CreateDirectory(Path.Combine(_dir, prj(0)))
            File.WriteAllText(Path.Combine(_dir, prj(0), "Module1.vb"), "Module Module1" & vbCrLf & "Sub Main()" & vbCrLf & prj(1) & vbCrLf & "End Sub" & vbCrLf & "End Module" & vbCrLf)
            File.WriteAllText(Path.Combine(_dir, prj(0), prj(0) & ".vbproj"),
                "<Project ToolsVersion=""4.0"" DefaultTargets=""Build"" xmlns=""http://schemas.microsoft.com/developer/msbuild/2003"">" &
                "<PropertyGroup><OutputType>Library</OutputType><AssemblyName>" & prj(0) & "</AssemblyName><TargetFrameworkVersion>v4.5</TargetFrameworkVersion><OutputPath>bin\Debug\</OutputPath></PropertyGroup>" &
                "<ItemGroup><Reference Include=""System"" /><Compile Include=""" & prj(2) & """ /></ItemGroup>" &
                "<Import Project=""$(MSBuildToolsPath)\Microsoft.VisualBasic.targets"" /></Project>")
            sln &= String.Format("Project(""{{F184B08F-C81C-45F6-A57F-5ABD9991F28F}}"") = ""{0}"", ""{0}\{0}.vbproj"", ""{{{1}}}""{2}EndProject{2}", prj(0), Guid.NewGuid(), vbCrLf)
        Next
        File.WriteAllText(_sol.OutputFile, sln)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        TranslateHelpers.ApplyApplicationSettings()
        Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub SolutionBuildListsErrorsAndWarningsPerProject()
        Dim compiled, failed, errorCount, warningCount As Integer
        Dim errors = _sol.CompileSolution("", compiled, failed, errorCount, warningCount)
        Assert.Equal({1, 2, 2, 1}, {compiled, failed, errorCount, warningCount})
        Assert.Equal({"Bad Module1.vb 3 error 'y' is", "Bad Module1.vb 3 warning Unused", "Lost vbc  error file '"},
                     errors.Select(Function(e) String.Join(" ", e.Project, e.Location, e.Line, e.Type, e.Description.Substring(0, 6))).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray())
    End Sub

    ' tests/Data/Runtime converts to code that calls the run-time library: string, array, date, file and
    ' message functions, a fixed-length string, a control array and a user control's parameterless event.
    ' The built program shows its form (on the display test.sh gives) and logs the VB6 events it gets.
    <Fact>
    Public Sub ConvertedProjectBuildsAgainstTheRuntimeLibrary()
        Dim sol = Sample.Open("Runtime", convert:=True)
        TranslateHelpers.ApplyApplicationSettings(Path.Combine(Path.GetDirectoryName(GetType(VBSolution).Assembly.Location), "devenv.exe"), Nothing, Nothing)
        Dim compiled, failed, errorCount, warningCount As Integer
        Dim errors = sol.CompileSolution("", compiled, failed, errorCount, warningCount)
        Assert.Equal(Array.Empty(Of String)(), errors.Select(Function(e) e.Location & ": " & e.Description).ToArray())
        Assert.Equal({1, 0}, {compiled, failed})

        Dim exe = Path.Combine(sol.OutputPath, "Runtime", "bin", "Debug", "Runtime.exe")
        Dim log = Path.Combine(Path.GetDirectoryName(exe), "events.log")
        Dim start As New Diagnostics.ProcessStartInfo("mono", String.Format("""{0}"" ""{1}""", exe, log)) With {.UseShellExecute = False}
        Using run = Diagnostics.Process.Start(start)
            Assert.True(run.WaitForExit(60000), "the program did not end")
        End Using
        Assert.Equal({"Initialize", "Load", "Change x", "Timer", "Click 1", "Full", "QueryUnload 1", "Unload"}, File.ReadAllLines(log))
    End Sub

    <Fact>
    Public Sub ProjectBuildCountsOnlyThatProject()
        Dim compiled, failed, errorCount, warningCount As Integer
        Dim errors = _sol.CompileSolution("Good", compiled, failed, errorCount, warningCount)
        Assert.Empty(errors)
        Assert.Equal({1, 0, 0, 0}, {compiled, failed, errorCount, warningCount})
    End Sub
End Class
