''' <summary>One test a job, through the engine's entry points as the start program calls them.</summary>
Public Class JobTests
    ''' <summary>
    ''' Converts the one-project sample and checks the solution, the project file, the module and
    ''' form code, and the copied library.
    ''' </summary>
    <Fact>
    Public Sub ConvertWritesSolutionProjectAndCode()
        Dim sol = Sample.Open("Sample", convert:=True)
        Dim sln = File.ReadAllText(sol.OutputFile)
        ' Multiline lets ^ match at the start of each line, so only lines that begin with
        ' "Project(" are counted and EndProject lines are not.
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(sln, "^Project\(", Text.RegularExpressions.RegexOptions.Multiline).Count)
        Dim prj = sol.Projects.Single()
        Dim vbproj = Xml.Linq.XDocument.Load(prj.OutputProjectFile)
        Assert.Equal("Sample", vbproj.Descendants().First(Function(e) e.Name.LocalName = "AssemblyName").Value)
        Assert.Contains("""Sample\Sample.vbproj""", sln)
        Dim folder = Path.GetDirectoryName(prj.OutputProjectFile)
        Dim main = File.ReadAllText(Path.Combine(folder, "Main.vb"))
        ' The VB6 Integer parameter and result both become Short.
        Assert.Contains("Function Twice(n As Short) As Short", main)
        ' GreetHello, the second enum member without a value, is 1.
        Assert.Contains("MsgBox6(My.Resources.str1)", main)
        Assert.Contains("Text1", File.ReadAllText(Path.Combine(folder, "Form1.Designer.vb")))
        ' Convert places VBLibrary.dll in a References folder under the solution's output path.
        Assert.True(File.Exists(Path.Combine(sol.OutputPath, "References", "VBLibrary.dll")))
    End Sub

    <Fact>
    Public Sub AnalyzeDeclaresSymbols()
        ' Sample.Open is called without convert here, and Analyze is run on its own.
        Dim sol = Sample.Open("Sample")
        sol.Analyze()
        Dim main = sol.Projects.Single().ProjectItems.Single(Function(i) i.Name = "Main")
        ' ToDictionary throws on a repeated name, so each module-level name must be declared only
        ' once.
        Dim names = main.Symbol.Symbols.Cast(Of VBSymbol).ToDictionary(Function(s) s.Name, Function(s) s.Kind)
        Assert.Equal(SymbolKind.Const, names("APP_TITLE"))
        Assert.Equal(SymbolKind.ClassVar, names("m_total"))
        Assert.Equal(SymbolKind.Function, names("Twice"))
    End Sub

    <Fact>
    Public Sub MetricsCountMethods()
        ' The prepare step adds Persistable = 1 inside the class's BEGIN block, which the project
        ' row later counts as one serializable class.
        Dim sol = Sample.Open("Sample", prepare:=Sub(folder) File.WriteAllText(Path.Combine(folder, "Counter.cls"), File.ReadAllText(Path.Combine(folder, "Counter.cls")).Replace("BEGIN", "BEGIN" & vbCrLf & "  Persistable = 1")))
        sol.Process()
        Dim table = VBCodeMetrics.LoadMetricsData(sol)
        Dim main = table.Rows.Cast(Of Data.DataRow).Single(Function(r) CStr(r("Item Name")) = "Main" AndAlso CStr(r("Type")) = "Module")
        ' Cells are compared with Double values, so the metric columns hold Double. Of Main's
        ' three methods, two are Public.
        Assert.Equal(3.0, main("Methods"))
        Assert.Equal(2.0, main("Public Methods"))
        ' Main's Do ... Loop While adds its own frame and its condition to the base 1.
        Dim mainMethod = table.Rows.Cast(Of Data.DataRow).Single(Function(r) CStr(r("Item Name")) = "Main" AndAlso CStr(r("Type")) = "Method")
        Assert.Equal(3.0, mainMethod("Cyclomatic Index"))
        Dim form = table.Rows.Cast(Of Data.DataRow).Single(Function(r) CStr(r("Item Name")) = "Form1")
        ' Form1 counts two controls.
        Assert.Equal(2.0, form("Controls"))
        Dim project = table.Rows.Cast(Of Data.DataRow).Single(Function(r) CStr(r("Type")) = "Project")
        Assert.Equal(1.0, project("Serializable Classes"))
    End Sub

    <Fact>
    Public Sub TraceInsertThenRemoveRestoresSources()
        Dim sol = Sample.Open("Sample")
        Dim file = sol.Projects.Single().ProjectItems.Single(Function(i) i.Name = "Main").FileName
        ' The raw bytes are kept so that the final comparison catches any change, including line
        ' endings.
        Dim before = IO.File.ReadAllBytes(file)
        sol.InsertTraceCode()
        Save(sol)
        Assert.Contains("AppTrace", IO.File.ReadAllText(file))
        ' A new solution parsed from disk removes the trace code, so removal works from the saved
        ' text alone, not from the earlier objects.
        sol = New VBSolution(sol.FileName)
        sol.Parse()
        sol.RemoveTraceCode()
        Save(sol)
        Assert.Equal(before, IO.File.ReadAllBytes(file))
    End Sub

    ''' <summary>
    ''' Writes each project file, then only the items flagged as modified.
    ''' </summary>
    Private Shared Sub Save(sol As VBSolution)
        For Each prj In sol.Projects
            prj.SaveSourceFile()
            For Each item In prj.ProjectItems.Where(Function(i) i.IsModified)
                item.SaveSourceFile()
            Next
        Next
    End Sub

    <Fact>
    Public Sub UpToDateFollowsExecutableTime()
        Dim sol = Sample.Open("Sample")
        Dim prj = sol.Projects.Single()
        ' Before an executable is written, the solution is not up to date.
        Assert.False(sol.IsUpToDate())
        File.WriteAllText(prj.OutputExeFile, "")
        ' A write time one minute ahead makes the executable newer than the sources that
        ' Sample.Open has just written.
        File.SetLastWriteTime(prj.OutputExeFile, Date.Now.AddMinutes(1))
        Assert.True(sol.IsUpToDate())
    End Sub

    <Fact>
    Public Sub ExtenderIsLoadedFromProgramFolder()
        ' The NotificationLogger extender must be among the installed extenders.
        Assert.Contains(ExtenderManager.InstalledExtenders, Function(e) e.Name = "NotificationLogger")
    End Sub
End Class

''' <summary>Warnings, rename rules and pragmas, as convert applies them.</summary>
Public Class ConversionRulesTests
    <Fact>
    Public Sub WarningsAreGroupedById()
        Dim sol = Sample.Open("Sample", convert:=True)
        ' Single requires exactly one Info group; its key is 0551 and it holds one warning, while
        ' no Warning-kind warning exists.
        Dim group = sol.GetWarningGroups(WarningKind.Info).Single()
        Assert.Equal("0551", group.Key)
        Assert.Single(group.Value)
        Assert.Empty(sol.GetWarnings(WarningKind.Warning))
    End Sub

    <Fact>
    Public Sub RenameRulesFromPragmaRenameMethodsAndTheirCalls()
        Dim sol = Sample.Open("Sample", convert:=True, prepare:=
            Sub(folder)
                Dim rules = Path.Combine(folder, "rules.xml")
                File.WriteAllText(rules, "<rules><symbol kind=""Method""><rule pattern=""^Twice$"" replace=""DoubleIt"" /></symbol></rules>")
                File.WriteAllText(Path.Combine(folder, "Sample.vbp.pragmas"), "'## ApplyRenameRules " & rules & vbCrLf)
            End Sub)
        Dim folderOut = Path.GetDirectoryName(sol.Projects.Single().OutputProjectFile)
        Assert.Contains("Function DoubleIt(", File.ReadAllText(Path.Combine(folderOut, "Main.vb")))
        ' The call in Form1.vb is renamed along with the declaration in Main.vb.
        Assert.Contains("DoubleIt(21)", File.ReadAllText(Path.Combine(folderOut, "Form1.vb")))
    End Sub

    <Fact>
    Public Sub MissingRulesFileIsLogged()
        Dim sol = Sample.Open("Sample", prepare:=Sub(folder) File.WriteAllText(Path.Combine(folder, "Sample.vbp.pragmas"), "'## ApplyRenameRules /no/such/rules.xml" & vbCrLf))
        ' RenameEngine is Shared. When the rules file is missing it stays Nothing, and the path
        ' appears in the activity log.
        Assert.Null(VBSolution.RenameEngine)
        Assert.Contains("/no/such/rules.xml", sol.GetActivityLogText())
    End Sub

    <Fact>
    Public Sub CatalogueHoldsEveryPragmaTheCodeNames()
        Dim names = VBPragmaInfo.AllPragmas.Select(Function(p) p.Name).ToList()
        ' The pragma constants are named after their value, e.g. AddAttribute = "addattribute".
        Dim constants = GetType(VBPragmas).GetFields().Where(Function(f) f.IsLiteral AndAlso CStr(f.GetValue(Nothing)) = f.Name.ToLowerInvariant()).ToList()
        Assert.True(constants.Count > 50)
        For Each field In constants
            Assert.Contains(CStr(field.GetValue(Nothing)), names)
        Next
    End Sub

    <Fact>
    Public Sub UnknownPragmaIsLoggedAndValidOneApplies()
        Dim sol = Sample.Open("Sample", convert:=True, prepare:=
            Sub(folder)
                Dim main = Path.Combine(folder, "Main.bas")
                File.WriteAllText(main, File.ReadAllText(main).Replace("Public Sub Main()", "'## frobnicate 1" & vbCrLf & "'## SetName" & vbCrLf & "'## m_total.SetName grandTotal" & vbCrLf & "Public Sub Main()").Replace("    Form1.Show", "    '## ReplaceStatement ""Form1.ShowDialog()""" & vbCrLf & "    Form1.Show"))
            End Sub)
        Assert.Contains("frobnicate", sol.GetActivityLogText())
        Assert.Contains("Unknown or invalid pragma: '## SetName ", sol.GetActivityLogText())
        Dim code = File.ReadAllText(Path.Combine(Path.GetDirectoryName(sol.Projects.Single().OutputProjectFile), "Main.vb"))
        Assert.Contains("grandTotal = c.Total", code)
        ' (?m) makes ^ and $ match on each line, and \r? accepts CRLF endings, so the replacement
        ' must stand alone on its own line.
        Assert.Matches("(?m)^\s*Form1\.ShowDialog\(\)\r?$", code)
    End Sub
End Class
