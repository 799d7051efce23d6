' The start program: each command creates the engine's own classes and calls its entry points.
Module Program
    ''' <summary>
    ''' Lock object for OnMessage, so that a message line and the failure count it may raise are
    ''' handled one event at a time.
    ''' </summary>
    Private ReadOnly Gate As New Object
    ''' <summary>
    ''' Counts parser messages of kind Error or higher; Main uses it to turn an otherwise successful
    ''' exit code into 1.
    ''' </summary>
    Private _failures As Integer

    ''' <summary>
    ''' Exit codes are 0 for success, 1 when errors were reported or a project failed to compile, 2
    ''' for bad usage, a missing file or an unreadable file, and 3 when the user canceled.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length = 0 Then Return Usage()
        TranslateHelpers.ApplyApplicationSettings()
        ' The three commands that need no file return here, before the argument and file checks
        ' below.
        Select Case args(0).ToLowerInvariant()
            Case "pragmas"
                For Each p In VBPragmaInfo.AllPragmas
                    Console.WriteLine("{0} [{1}] {2}", p.Name, p.ScopeRegex, p.Description)
                    For Each par In p.Parameters
                        Console.WriteLine("    {0} = {1}  {2}", par.Name, par.DefaultValue, par.Description)
                    Next
                Next
                Return 0
            Case "extenders"
                For Each ext In ExtenderManager.InstalledExtenders
                    Console.WriteLine("{0} (priority {1}, enabled {2}): {3}", ext.Name, ext.Priority, ext.Enabled, ext.Description)
                Next
                Console.Write(ExtenderManager.ErrorMessages)
                Return 0
            Case "resetcache"
                Console.WriteLine("Cache reset: {0}", TypeLibIndex.ResetCache())
                Return 0
        End Select
        ' Folds the two-word trace form into one command, dropping any further arguments:
        ' {"trace", "Insert", "a.vbp"} becomes {"trace-insert", "a.vbp"}. With only two arguments
        ' "trace" stays as it is and is rejected on the next line.
        If args(0) = "trace" AndAlso args.Length > 2 Then args = {"trace-" & args(1).ToLowerInvariant(), args(2)}
        If args.Length < 2 OrElse Array.IndexOf({"convert", "analyze", "metrics", "warnings", "compile", "trace-insert", "trace-remove", "uptodate"}, args(0).ToLowerInvariant()) < 0 Then Return Usage()
        ' The warning kind is checked before parsing, so the Enum.Parse in PrintWarnings is only
        ' reached with a valid name or the default "All".
        If args(0) = "warnings" AndAlso args.Length > 2 AndAlso Not [Enum].TryParse(args(2), True, New WarningKind) Then
            Console.Error.WriteLine("Unknown warning kind: " & args(2))
            Return 2
        End If
        If Not File.Exists(args(1)) Then
            Console.Error.WriteLine("File not found: " & args(1))
            Return 2
        End If
        Dim sol As New VBSolution(Path.GetFullPath(args(1)))
        ' The handler is attached before Parse so that messages raised while reading are printed
        ' and counted too.
        AddHandler sol.ParseMessage, AddressOf OnMessage
        Try
            sol.Parse()
        Catch ex As Exception
            Console.Error.WriteLine("Cannot read {0}: {1}", args(1), ex.Message)
            Return 2
        End Try
        ' The activity log is printed for every file command that parsed, including canceled runs.
        ' A nonzero result from the command is kept; only a 0 becomes 1 when errors were counted.
        Dim result = RunCommand(sol, args)
        Console.WriteLine("--- activity log ---")
        Console.Write(sol.GetActivityLogText())
        If result = 0 AndAlso _failures > 0 Then result = 1
        Return result
    End Function

    Private Function RunCommand(sol As VBSolution, args As String()) As Integer
        Select Case args(0).ToLowerInvariant()
            Case "analyze"
                sol.Analyze()
                For Each prj In sol.Projects
                    For Each item In prj.ProjectItems
                        Console.WriteLine("{0} {1}: {2} statements", item.Kind, item.Name, item.Statements.Count)
                        If item.Symbol IsNot Nothing Then PrintSymbols(item.Symbol, "    ")
                    Next
                Next
            Case "convert", "warnings", "compile"
                If args(0) = "convert" AndAlso args.Length > 2 Then sol.OutputPath = Path.GetFullPath(args(2))
                ' Convert runs only after an uncanceled Process, and a cancel in either step
                ' returns 3 before anything is written.
                sol.Process()
                If Not sol.UserCanceled Then sol.Convert()
                If sol.UserCanceled Then Return 3
                ' The warnings command stops before Write, so it lists warnings without producing
                ' output files.
                If args(0) = "warnings" Then Return PrintWarnings(sol, If(args.Length > 2, args(2), "All"))
                sol.Write()
                Console.WriteLine("Solution: " & sol.OutputFile)
                For Each prj In sol.Projects
                    Console.WriteLine("Project {0} ({1}, {2} items): {3}", prj.Name, prj.Kind, prj.ProjectItems.Count, prj.OutputProjectFile)
                Next
                ' An empty project name is passed when none is given on the command line.
                If args(0) = "compile" Then Return Compile(sol, If(args.Length > 2, args(2), ""))
            Case "metrics"
                sol.Process()
                Dim table = VBCodeMetrics.LoadMetricsData(sol)
                ' The "Item Object" column is left out of the CSV, and the same column list drives
                ' both the header and each row, so they stay aligned.
                Dim columns = table.Columns.Cast(Of DataColumn).Where(Function(c) c.ColumnName <> "Item Object").ToList()
                Console.WriteLine(String.Join(",", columns.Select(Function(c) c.ColumnName)))
                For Each row As DataRow In table.Rows
                    Console.WriteLine(String.Join(",", columns.Select(Function(c) row(c).ToString())))
                Next
            Case "trace-insert", "trace-remove"
                If args(0) = "trace-insert" Then sol.InsertTraceCode() Else sol.RemoveTraceCode()
                For Each prj In sol.Projects
                    prj.SaveSourceFile()
                    ' Each project's source file is saved, but only items that the trace step
                    ' marked as modified are rewritten.
                    For Each item In prj.ProjectItems.Where(Function(i) i.IsModified)
                        item.SaveSourceFile()
                        Console.WriteLine("Saved " & item.FileName)
                    Next
                Next
            Case "uptodate"
                For Each prj In sol.Projects
                    Console.WriteLine("{0}: {1} ({2})", prj.Name, prj.IsUpToDate(), prj.OutputExeFile)
                Next
                Console.WriteLine("Solution up to date: {0}", sol.IsUpToDate())
            Case Else
                Return Usage()
        End Select
        Return 0
    End Function

    Private Sub PrintSymbols(owner As VBSymbol, indent As String)
        ' Members inherited from the VB6 base class (a form's Caption...) have no statement.
        For Each symb In owner.Symbols.Cast(Of VBSymbol).Where(Function(s) s.Statement IsNot Nothing OrElse s.Kind = SymbolKind.Component)
            Console.WriteLine("{0}{1} {2} {3} As {4}", indent, symb.Name, symb.Kind, symb.Scope, symb.TypeName)
            ' Recursion stops once the indent reaches 12 characters. Starting at "    ", symbols
            ' print at 4, 8 and 12 spaces, so at most three levels are shown.
            If symb.HasSymbols AndAlso indent.Length < 12 Then PrintSymbols(symb, indent & "    ")
        Next
    End Sub

    Private Function PrintWarnings(sol As VBSolution, kind As String) As Integer
        Dim filter = CType([Enum].Parse(GetType(WarningKind), kind, True), WarningKind)
        ' Grouped totals come first, each with the message of its first warning, then every
        ' warning on its own line, then the report.
        For Each group In sol.GetWarningGroups(filter)
            Console.WriteLine("{0}: {1} x {2}", group.Key, group.Value.Count, group.Value(0).Message)
        Next
        For Each w In sol.GetWarnings(filter)
            Console.WriteLine("{0}/{1}:{2} [{3}] {4}", w.Project.Name, w.ProjectItem.Name, w.LineNumber, w.Kind, w.Message)
        Next
        sol.RunWarningReport(filter)
        Return 0
    End Function

    Private Function Compile(sol As VBSolution, projectName As String) As Integer
        Dim compiled, failed, errorCount, warningCount As Integer
        ' The four counters are passed to CompileSolution and printed after it returns, together
        ' with each error it lists.
        Dim errors = sol.CompileSolution(projectName, compiled, failed, errorCount, warningCount)
        Console.WriteLine("Compiled: {0}, failed: {1}, errors: {2}, warnings: {3}", compiled, failed, errorCount, warningCount)
        For Each e In errors
            Console.WriteLine("{0}: {1}({2}): {3} {4}", e.Project, e.Location, e.Line, e.Type, e.Description)
        Next
        ' Only failed projects change the exit code; compile errors or warnings alone still return
        ' 0.
        Return If(failed > 0, 1, 0)
    End Function

    Private Sub OnMessage(sender As Object, e As ParseMessageEventArgs)
        SyncLock Gate
            Dim m = e.Message
            ' Relies on the enum order: kinds from Warning upward go to standard error and lower
            ' kinds go to standard output.
            Dim w = If(m.Kind >= ParserMessageKind.Warning, Console.Error, Console.Out)
            w.WriteLine("[" & m.Kind.ToString() & "] " & m.GetMessageText(True))
            If m.Kind >= ParserMessageKind.Error Then _failures += 1
        End SyncLock
    End Sub

    Private Function Usage() As Integer
        Console.Error.WriteLine("Usage: VBMigrationTool <command> [arguments]
  convert <file.vbg|.vbp|.mak> [outputFolder]   convert to a VB.NET solution
  analyze <file>                               parse and list each item's statements and symbols
  metrics <file>                               code metrics as CSV
  warnings <file> [Info|ToDo|Warning|Issue|All] conversion warnings by id, then each one
  compile <file> [projectName]                 convert, write and build the solution
  trace insert|remove <file>                   add or remove trace code in the VB6 sources
  uptodate <file>                              is each project's executable newer than its sources
  pragmas | extenders | resetcache             list pragmas, list extenders, empty the interop cache")
        ' Every path that shows usage also returns exit code 2.
        Return 2
    End Function
End Module
