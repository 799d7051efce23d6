' Computes code metrics for a VB6 solution as a dictionary from CodeMetric to Double, at four
' nested levels: solution, project, project item and method. Each constructor builds the metrics
' of its children, stores them on the child's symbol, and adds their values into its own keys.
' Derived ratios are then recomputed from the summed totals. Metric names and titles come from an
' embedded XML resource; each name must match a CodeMetric member name, because names are turned
' back into enum values with Enum.Parse. LoadMetricsData builds the whole tree and flattens it
' into a DataTable, and FindSymbols later reads the metrics that were stored on the symbols.
Imports System.Xml

Public Class VBCodeMetrics
    Inherits Dictionary(Of CodeMetric, Double)

    ''' <summary>
    ''' Keyed by metric name, which GetCodeMetricFromMetricName parses into a CodeMetric; each Title
    ''' becomes a DataTable column caption.
    ''' </summary>
    Public Shared ReadOnly AllMetrics As New Dictionary(Of String, MetricInfo)
    Shared Sub New()
        '---- load metric infos
        Dim XmlMetrics As New Xml.XmlDocument
        ' Runs once in the type initializer, before any instance or shared member is used; if this
        ' throws, the whole class becomes unusable.
        XmlMetrics.LoadXml(ResourceUtils.GetManifestResourceFile("VBMetricInfos.xml"))

        For Each XmlMetric As XmlElement In XmlMetrics.SelectNodes("//metrics/metric")
            ' CBool throws on an empty or non-boolean isPercentage attribute, which fails the type
            ' initializer.
            Dim Info As New MetricInfo(XmlMetric.GetAttribute("name"),
                            XmlMetric.GetAttribute("title"),
                            XmlMetric.GetAttribute("description"),
                            XmlMetric.GetAttribute("validScopes"),
                            CBool(XmlMetric.GetAttribute("isPercentage")))
            ' A metric name that appears twice in the XML makes Add throw.
            AllMetrics.Add(Info.Name, Info)
        Next
    End Sub

    Public Sub New(prj As VBProject)
        ' Zeroes the project, item, method and code-block ranges; this matters because
        ' AddToCodeMetrics only sums keys that already exist here.
        InitMetricsForProject()

        Me(CodeMetric.ProjectItems) = prj.ProjectItems.Count

        For Each Item As VBProjectItem In prj.ProjectItems
            ' Kinds that match no case are counted only in ProjectItems.
            Select Case Item.Kind
                Case ProjectItemKind.Module
                    Me(CodeMetric.Modules) += 1
                Case ProjectItemKind.Class
                    Me(CodeMetric.Classes) += 1
                Case ProjectItemKind.Form, ProjectItemKind.MDIForm
                    Me(CodeMetric.Forms) += 1
                Case ProjectItemKind.UserControl
                    Me(CodeMetric.UserControls) += 1
                Case ProjectItemKind.DataEnvironment
                    Me(CodeMetric.DataEnvironments) += 1
                Case ProjectItemKind.PropertyPage
                    Me(CodeMetric.PropertyPages) += 1
                Case ProjectItemKind.UserDocument
                    Me(CodeMetric.UserDocuments) += 1
            End Select

            If Not Item.OptionExplicit Then Me(CodeMetric.ProjectItemsWithOptionExplicitOff) += 1
            ' A COM class here means a Class item whose symbol scope is Public.
            If Item.Kind = ProjectItemKind.Class AndAlso Item.Symbol.Scope = SymbolScope.Public _
                Then Me(CodeMetric.ComClasses) += 1
            If Item.GeneratesInterface Then Me(CodeMetric.Interfaces) += 1
            If Item.Symbol.TestModifiers(SymbolModifiers.Disposable) Then Me(CodeMetric.DisposableClasses) += 1
            If Item.IsSerializable Then Me(CodeMetric.SerializableClasses) += 1
            If Item.IsMtsClass Then Me(CodeMetric.MtsClasses) += 1

            ' The item's metrics are computed and stored on its symbol first, so LoadMetricsData
            ' can read them later without recomputing.
            Item.Symbol.CodeMetrics = New VBCodeMetrics(Item)
            AddToCodeMetrics(Item.Symbol.CodeMetrics)
        Next

        ' Ratios are recomputed from the aggregated totals, replacing the values that were summed
        ' in from the children whenever code lines and code chars are both positive.
        EvalDerivedMetrics()
    End Sub

    Public Sub New(prjItem As VBProjectItem)
        ' Zeroes the item, method and code-block ranges so that method totals can be summed in.
        InitMetricsForProjectItem()

        ' Only symbols that have a declaring statement are counted. Declares are tested first so
        ' that they are not also counted as methods.
        For Each Sym In prjItem.Symbol.Symbols
            If Sym.Statement IsNot Nothing Then
                If Sym.IsDeclare Then
                    Me(CodeMetric.Declares) += 1
                ElseIf Sym.Kind = SymbolKind.ClassVar Then
                    Me(CodeMetric.Fields) += 1
                    If Sym.IsPublic Then
                        Me(CodeMetric.PublicFields) += 1
                        ' Public fields of a standard module are also counted as global variables.
                        If prjItem.Kind = ProjectItemKind.Module Then Me(CodeMetric.GlobalVariables) += 1
                    End If
                    EvalVariableMetric(Sym)
                ElseIf Sym.IsMethod Then
                    Me(CodeMetric.Methods) += 1
                    ' Any scope other than Private counts as public, including Friend.
                    If Sym.Scope <> SymbolScope.Private Then Me(CodeMetric.PublicMethods) += 1
                ElseIf Sym.Kind = SymbolKind.Property Then
                    Me(CodeMetric.Properties) += 1
                    If Sym.Scope <> SymbolScope.Private Then Me(CodeMetric.PublicProperties) += 1
                ElseIf Sym.Kind = SymbolKind.Event Then
                    Me(CodeMetric.Events) += 1
                End If
            End If
        Next

        '---- evaluate the metrics of each method
        Dim LastCodeIndex As Integer = 0
        ' LastCodeIndex tracks the last statement that is neither a remark nor empty. Each method
        ' scan starts just after it, so comments and blank lines directly above a method header
        ' count toward that method. For example, with code at 4, a remark at 5 and Sub at 6, the
        ' scan starts at 5.
        For Index = 0 To prjItem.Statements.Count - 1
            Dim Stmt = prjItem.Statements(Index)
            If IsAnyOf(Stmt.Keyword, "sub", "function", "property get", "property let", "property set") Then
                Dim MethodSym = Stmt.Symbols(0)
                ' The start index is passed as an expression, so the ByRef advance inside the
                ' method constructor is not seen here. This loop keeps walking through the body,
                ' and the body's End statement becomes the new LastCodeIndex.
                MethodSym.CodeMetrics = New VBCodeMetrics(MethodSym, prjItem.Statements, LastCodeIndex + 1)
                ' Method totals such as parameters, cyclomatic index and exits accumulate into the
                ' item.
                AddToCodeMetrics(MethodSym.CodeMetrics)
            ElseIf Not Stmt.IsRemarkOrEmpty(False) Then
                LastCodeIndex = Index
            End If
        Next

        ' Resets only the line and char counts summed from methods; the scan below recounts them
        ' over the whole source, including the declarations section. The method-level ranges keep
        ' their summed values.
        InitMetricsForCodeBlock()
        Me(CodeMetric.FileSize) = prjItem.FileText.Length
        Me(CodeMetric.TotalChars) = prjItem.SourceCode.Length

        ' Classifies physical lines by their trimmed start: empty, remark (' or Rem ), or code. A
        ' line with code followed by a trailing remark counts as code.
        Dim LineSplitter As New LineSplitter(prjItem.SourceCode)
        Me(CodeMetric.TotalLines) = LineSplitter.Length
        For Lno = 0 To LineSplitter.Length - 1
            Dim Line = LineSplitter(Lno).Trim
            If Line.Length = 0 Then
                Me(CodeMetric.EmptyLines) += 1
            ElseIf StartsWithAnyOf(Line, "'", "Rem ") Then
                Me(CodeMetric.RemarkLines) += 1
            Else
                Me(CodeMetric.CodeLines) += 1
            End If
        Next

        ' Counts logical statements; the empty keyword is skipped, so blank statements count
        ' neither as code nor as remarks.
        For Each Statement In prjItem.Statements
            Select Case Statement.Keyword
                Case "pragma§"
                    Me(CodeMetric.Pragmas) += 1
                Case "rem"
                    Me(CodeMetric.Remarks) += 1
                    Me(CodeMetric.RemarkChars) += Statement.CodeText.Trim.Length
                Case ""
                Case Else
                    Me(CodeMetric.CodeStatements) += 1
                    Me(CodeMetric.CodeChars) += Statement.CodeText.Trim.Length
            End Select
        Next

        For Each Statement In prjItem.Statements
            Select Case Statement.Keyword
                Case "enum"
                    Me(CodeMetric.Enums) += 1
                Case "enumitem§"
                    Me(CodeMetric.EnumItems) += 1
                Case "type"
                    Me(CodeMetric.Udts) += 1
                Case "typeitem§"
                    Me(CodeMetric.UdtItems) += 1
                Case "#if"
                    Me(CodeMetric.IfDirectives) += 1
            End Select
        Next

        If prjItem.HasDesigner Then
            ' Controls are taken from the designer component's children (GetChildComponents called
            ' with False).
            Dim Controls = prjItem.Component.GetChildComponents(False)
            Me(CodeMetric.Controls) = Controls.Count
            Me(CodeMetric.ControlArrays) = prjItem.ControlArrays.Count
            For Each Ctl In Controls
                ' Controls mapped to the VB6 placeholder type are counted as unsupported.
                If Ctl.NetType Is Types.VB6Placeholder Then Me(CodeMetric.UnsupportedControls) += 1
            Next
        End If

        EvalDerivedMetrics()
    End Sub

    ''' <summary>
    ''' Reached only through LoadMetricsData; each project's metrics are stored on its symbol and
    ''' summed here.
    ''' </summary>
    Private Sub New(sol As VBSolution)
        InitMetricsForProject()

        For Each prj In sol.Projects
            prj.Symbol.CodeMetrics = New VBCodeMetrics(prj)
            AddToCodeMetrics(prj.Symbol.CodeMetrics)
        Next

        EvalDerivedMetrics()
    End Sub

    ''' <summary>
    ''' Scans statements from statIndex until the matching End Sub, End Function or End Property,
    ''' advancing statIndex past each statement it consumes.
    ''' </summary>
    Private Sub New(methodSymbol As VBSymbol, statements As List(Of VBStatement), ByRef statIndex As Integer)
        InitMetricsForMethod()
        EvalMethodMetrics(methodSymbol)

        Dim MaxNesting As Integer = 0
        ' Stack for the cyclomatic index. The base 1 stands for the method itself, each block
        ' opener pushes its starting value, and branch keywords add 1 to the top. Closers pop two
        ' entries and push their sum, folding the block into the enclosing one. For example, a For
        ' loop pushes 2 and Next folds it, giving 3; a Select with three Cases goes 1, 1, then 4,
        ' then 5 at End Select.
        Dim Cyclomatic As New Stack(Of Integer)
        Cyclomatic.Push(1)

        Do
            ' Running out of statements before an End statement stops the scan; the debugger break
            ' fires only when ConditionalBreak(2) returns true.
            If statIndex >= statements.Count Then
                If VBLibrary.VB6SpecialMethods.ConditionalBreak(2) Then Debugger.Break()
                Exit Do
            End If

            Dim Stmt = statements(statIndex)
            ' A statement starts a line only when the previous one ended with CRLF, so several
            ' statements on one line add a single code or remark line. The first statement of the
            ' list never counts as a line start.
            Dim IsLineStart = statIndex > 0 AndAlso statements(statIndex - 1).Delimiter = vbCrLf
            ' TotalLines here counts statements, not physical lines.
            Me(CodeMetric.TotalLines) += 1
            Me(CodeMetric.TotalChars) += Stmt.Text.Length

            Select Case Stmt.Keyword
                Case ""
                    Me(CodeMetric.EmptyLines) += 1
                Case "rem"
                    Me(CodeMetric.Remarks) += 1
                    Me(CodeMetric.RemarkChars) += Stmt.CodeText.Trim.Length
                    If IsLineStart Then Me(CodeMetric.RemarkLines) += 1
                Case "pragma§"
                    Me(CodeMetric.Pragmas) += 1
                Case "if", "for", "for each", "do while", "do until", "while"
                    ' These openers push 2 because their condition sits on the opening line. A
                    ' plain Do pushes 1, and its condition is added when the loop closes.
                    Cyclomatic.Push(2)
                Case "do", "select case"
                    Cyclomatic.Push(1)
                Case "elseif", "case"
                    If Cyclomatic.Count >= 1 Then Cyclomatic.Push(Cyclomatic.Pop() + 1)
                Case "end if", "end select", "next", "loop", "wend"
                    If Cyclomatic.Count >= 2 Then Cyclomatic.Push(Cyclomatic.Pop() + Cyclomatic.Pop())
                Case "loop while", "loop until"
                    ' Adds 1 for the trailing condition of a plain Do. For example, Do, Loop While
                    ' gives base 1 plus 1 plus 1 = 3.
                    If Cyclomatic.Count >= 2 Then Cyclomatic.Push(Cyclomatic.Pop() + 1 + Cyclomatic.Pop())
                Case "exit sub", "exit function", "exit property"
                    Me(CodeMetric.ExitPoints) += 1
                Case "goto"
                    Me(CodeMetric.Gotos) += 1
                Case "gosub"
                    Me(CodeMetric.Gosubs) += 1
                Case "on goto", "on gosub"
                    Me(CodeMetric.OnGotosAndGosubs) += 1
                Case "on error"
                    Me(CodeMetric.OnErrors) += 1
                Case "resume"
                    Me(CodeMetric.Resumes) += 1
                Case "open", "close", "get", "put", "lock", "unlock", "input", "line input"
                    Me(CodeMetric.FileOperations) += 1
                ' The End statement counts as an exit point, so a method without any Exit
                ' statement reports 1.
                Case "end sub", "end function", "end property"
                    Me(CodeMetric.ExitPoints) += 1
                    Exit Do
                Case Else
                    Me(CodeMetric.CodeStatements) += 1
                    Me(CodeMetric.CodeChars) += Stmt.CodeText.Trim.Length
                    If IsLineStart Then Me(CodeMetric.CodeLines) += 1
            End Select

            ' Nesting is measured as the stack depth including the base entry, so a method with no
            ' blocks has nesting 1 and one If inside gives 2.
            If MaxNesting < Cyclomatic.Count Then MaxNesting = Cyclomatic.Count
            statIndex += 1
        Loop

        ' With balanced blocks, the top of the stack is the folded base entry.
        Me(CodeMetric.CyclomaticIndex) = Cyclomatic.Pop()
        Me(CodeMetric.NestingLevel) = MaxNesting
        EvalDerivedMetrics()
    End Sub

    ''' <summary>
    ''' Copies only metrics present in the symbol's dictionary, writing each value into the column
    ''' named by the metric's Title. Any failure while assigning is swallowed, leaving the cell
    ''' empty.
    ''' </summary>
    Private Shared Sub AddSymbolMetricsToRow(symb As VBSymbol, row As DataRow)
        If symb.CodeMetrics IsNot Nothing Then
            For Each MetricName In AllMetrics.Keys
                Dim MetricEnum = GetCodeMetricFromMetricName(MetricName)
                If symb.CodeMetrics.ContainsKey(MetricEnum) Then
                    Try
                        row.Item(AllMetrics(MetricName).Title) = symb.CodeMetrics.Item(MetricEnum)
                    Catch
                        '---- key not found
                    End Try
                End If
            Next
        End If
    End Sub

    Private Sub AddToCodeMetrics(sourceMetrics As VBCodeMetrics)
        ' Iterates a snapshot of the keys, so assigning values does not disturb the enumeration.
        ' Keys present only in sourceMetrics are ignored.
        For Each Metric In New List(Of CodeMetric)(Keys)
            If sourceMetrics.ContainsKey(Metric) Then Me(Metric) += sourceMetrics(Metric)
        Next
    End Sub

    Private Sub EvalDerivedMetrics()
        ' The guard avoids dividing by zero. For example, 20 code lines, 5 remark lines and 600
        ' code chars give a ratio of 0.25 and an average line length of 30.
        If Me(CodeMetric.CodeLines) > 0 AndAlso Me(CodeMetric.CodeChars) > 0 Then
            Me(CodeMetric.RemarkToCodeLinesRatio) = Me(CodeMetric.RemarkLines) / Me(CodeMetric.CodeLines)
            Me(CodeMetric.RemarkToCodeCharsRatio) = Me(CodeMetric.RemarkChars) / Me(CodeMetric.CodeChars)
            Me(CodeMetric.AverageCodeLineLength) = Me(CodeMetric.CodeChars) / Me(CodeMetric.CodeLines)
        End If
    End Sub

    Private Sub EvalMethodMetrics(methodSymbol As VBSymbol)
        If methodSymbol IsNot Nothing Then
            ' Locals are all child symbols minus the parameters. Variable metrics are evaluated
            ' for every child symbol, parameters included.
            Me(CodeMetric.Parameters) += methodSymbol.ParametersCount
            Me(CodeMetric.LocalVariables) += (methodSymbol.Symbols.Count - methodSymbol.ParametersCount)
            For Each Var In methodSymbol.Symbols
                EvalVariableMetric(Var)
            Next
        End If
    End Sub

    Private Sub EvalVariableMetric(varSymbol As VBSymbol)
        ' The ElseIf chain puts each variable into at most one category, first match winning; for
        ' example, a Variant array with nonzero bounds counts only as Variant.
        If varSymbol.IsFixedString Then
            Me(CodeMetric.FixedLengthVariables) += 1
        ElseIf varSymbol.IsVariant Then
            Me(CodeMetric.VariantVariables) += 1
        ElseIf varSymbol.IsAutoInstancing Then
            Me(CodeMetric.AutoInstancingVariables) += 1
        ElseIf varSymbol.IsArray AndAlso varSymbol.HasNonzeroLBounds Then
            Me(CodeMetric.NonZeroBoundArrayVariables) += 1
        ElseIf varSymbol.TestModifiers(SymbolModifiers.ImplicitlyDeclared) Then
            Me(CodeMetric.ImplicitLocalVariables) += 1
        End If
    End Sub

    ''' <summary>
    ''' Recursive calls pass Nothing as the sort key, so only the outermost call sorts the combined
    ''' list. A sortKey equal to the enum's zero value is treated as no sort.
    ''' </summary>
    Public Shared Function FindSymbols(parentSymbol As VBSymbol, resultLevel As SymbolLevel, sortKey As CodeMetric, Optional descending As Boolean = False) As List(Of VBSymbol)
        '---- returns the list of symbols with a least one valid code metrics defined and within the parent symbol
        Dim List As New List(Of VBSymbol)

        '---- collect the code metrics
        Select Case parentSymbol.Kind
            Case SymbolKind.Solution
                ' A Solution result level finds nothing, since neither the project nor the item
                ' branch adds symbols for it.
                For Each Prj In DirectCast(parentSymbol.Value, VBSolution).Projects
                    Dim Syms = FindSymbols(Prj.Symbol, resultLevel, Nothing)
                    List.AddRange(Syms)
                Next
            Case SymbolKind.Project
                If resultLevel = SymbolLevel.Project Then
                    List.Add(parentSymbol)
                Else
                    For Each PrjItem In DirectCast(parentSymbol.Value, VBProject).ProjectItems
                        Dim Syms = FindSymbols(PrjItem.Symbol, resultLevel, Nothing)
                        List.AddRange(Syms)
                    Next
                End If
            ' Other kinds, such as property pages or data environments, contribute nothing.
            Case SymbolKind.Module, SymbolKind.Class, SymbolKind.Form, SymbolKind.UserControl
                If resultLevel = SymbolLevel.ProjectItem Then
                    List.Add(parentSymbol)
                ElseIf resultLevel = SymbolLevel.ClassMember Then
                    For Each Sym In parentSymbol.Symbols
                        ' Only members with stored metrics are returned, which are the methods
                        ' reached by the item constructor.
                        If Sym.CodeMetrics IsNot Nothing Then List.Add(Sym)
                    Next
                End If
        End Select

        '---- sort the list
        If sortKey <> Nothing Then List.Sort(New CodeMetricComparer(sortKey, descending))

        Return List
    End Function

    Private Shared Function GetCodeMetricFromMetricName(metricName As String) As CodeMetric
        ' Enum.Parse throws for a name that matches no CodeMetric member.
        Return [Enum].Parse(GetType(CodeMetric), metricName)
    End Function

    Private Shared Function GetItemType(symb As VBSymbol) As String
        Select Case symb.Kind
            Case SymbolKind.Solution
                Return "Solution"
            Case SymbolKind.Project
                Return "Project"
            ' Components are reported with the Class label.
            Case SymbolKind.Component, SymbolKind.Class
                Return "Class"
            Case SymbolKind.Module
                Return "Module"
            Case SymbolKind.Form
                Return "Form"
            Case SymbolKind.UserControl
                Return "User Control"
            Case SymbolKind.Sub, SymbolKind.Function
                Return "Method"
            Case SymbolKind.Property
                Return "Property"
            Case Else
                Return "Unknown"
        End Select
    End Function

    Private Sub InitMetricRange(fromMetric As CodeMetric, toMetric As CodeMetric)
        ' Walks the enum by integer value, so the declaration order of CodeMetric decides which
        ' metrics belong to each level's range.
        For Metric = fromMetric To toMetric
            Me(Metric) = 0
        Next
    End Sub

    Private Sub InitMetricsForCodeBlock()
        ' Levels nest: each Init method calls the one below it, so higher levels hold every key
        ' the lower levels use.
        InitMetricRange(CodeMetric.TotalChars, CodeMetric.AverageCodeLineLength)
    End Sub

    Private Sub InitMetricsForMethod()
        InitMetricsForCodeBlock()
        InitMetricRange(CodeMetric.Parameters, CodeMetric.NestingLevel)
    End Sub

    Private Sub InitMetricsForProject()
        InitMetricsForProjectItem()
        InitMetricRange(CodeMetric.ProjectItems, CodeMetric.ProjectItemsWithOptionExplicitOff)
    End Sub

    Private Sub InitMetricsForProjectItem()
        InitMetricsForMethod()
        InitMetricRange(CodeMetric.FileSize, CodeMetric.UnsupportedControls)
    End Sub

    Public Shared Function LoadMetricsData(solution As VBSolution) As DataTable
        ' Five descriptive columns come first, then one Double column per metric, named by its
        ' title.
        Dim Table As New DataTable()
        Table.Columns.Add("Item Name", GetType(String))
        Table.Columns.Add("Item Object", GetType(Object))
        Table.Columns.Add("Type", GetType(String))
        Table.Columns.Add("Scope", GetType(String))
        Table.Columns.Add("Parent", GetType(String))
        For Each Metric In AllMetrics
            Table.Columns.Add(Metric.Value.Title, GetType(Double))
        Next

        ' Computes the whole tree of metrics once; the flattening pass below only reads the stored
        ' values.
        solution.Symbol.CodeMetrics = New VBCodeMetrics(solution)

        LoadMetricsData(Table, solution, "", Nothing)
        ' Marks all rows as unchanged, so the returned table starts with no pending edits.
        Table.AcceptChanges()
        Return Table
    End Function

    ''' <summary>
    ''' Adds the item's row after recursing into its children, so child rows come before their
    ''' parent. Parent holds a backslash path: with solution S, project P and item M, the project
    ''' row gets S, the item row S\P and a member row S\P\M.
    ''' </summary>
    Private Shared Sub LoadMetricsData(table As DataTable, item As Object, parentName As String, extData As Object)
        '-- extData: VBProjectItem for symbol, Nothing otherwise

        Dim Row = table.NewRow
        Row("Parent") = parentName
        If TypeOf item Is VBSolution Then
            Dim Sol = DirectCast(item, VBSolution)
            Row("Item Name") = Sol.Name
            Row("Type") = "Solution"
            Row("Scope") = "Public"
            Row("Item Object") = Sol.Symbol
            AddSymbolMetricsToRow(Sol.Symbol, Row)
            For Each Prj In Sol.Projects
                LoadMetricsData(table, Prj, Sol.Name, Nothing)
            Next

        ElseIf TypeOf item Is VBProject Then
            Dim Prj = DirectCast(item, VBProject)
            Row("Item Name") = Prj.Name
            Row("Type") = "Project"
            Row("Scope") = "Public"
            Row("Item Object") = Prj.Symbol
            AddSymbolMetricsToRow(Prj.Symbol, Row)
            For Each PrjItem In Prj.ProjectItems
                LoadMetricsData(table, PrjItem, parentName & "\" & Prj.Name, Nothing)
            Next

        ElseIf TypeOf item Is VBProjectItem Then
            Dim PrjItem = DirectCast(item, VBProjectItem)
            Row("Item Name") = PrjItem.Name
            Row("Type") = GetItemType(PrjItem.Symbol)
            Row("Scope") = If(PrjItem.Symbol.Scope = SymbolScope.Public, "Public", "Private")
            Row("Item Object") = PrjItem.Symbol
            AddSymbolMetricsToRow(PrjItem.Symbol, Row)
            ' Public module-kind symbols are skipped; all private symbols are visited.
            For Each Sym In PrjItem.PublicSymbols
                If Sym.Kind <> SymbolKind.Module Then
                    LoadMetricsData(table, Sym, parentName & "\" & PrjItem.Name, PrjItem)
                End If
            Next
            For Each Sym In PrjItem.PrivateSymbols
                LoadMetricsData(table, Sym, parentName & "\" & PrjItem.Name, PrjItem)
            Next

        ElseIf TypeOf item Is VBSymbol Then
            Dim Sym = DirectCast(item, VBSymbol)
            Dim PrjItem = DirectCast(extData, VBProjectItem)
            Row("Item Name") = Sym.Name
            Row("Type") = GetItemType(Sym)
            Row("Scope") = If(Sym.Scope = SymbolScope.Public, "Public", "Private")
            Row("Item Object") = Sym
            If Sym.Kind = SymbolKind.Property Then
                ' A property with no property data produces no row, because the method exits
                ' before the row is added.
                Dim PropData = PrjItem.GetProperty(Sym.Name)
                If PropData Is Nothing Then Exit Sub
                '---- property metric is the sum of get, set and let symbol values
                Dim PropSymb As VBSymbol
                ' The first accessor present decides which metrics are reported. Their values are
                ' then summed across Get, Let and Set; for example, Get with cyclomatic index 2
                ' and Let with 3 gives 5.
                If PropData.GetSymbol IsNot Nothing Then
                    PropSymb = PropData.GetSymbol
                ElseIf PropData.LetSymbol IsNot Nothing Then
                    PropSymb = PropData.LetSymbol
                Else
                    PropSymb = PropData.SetSymbol
                End If
                For Each MetricName In AllMetrics.Keys
                    Dim MetricEnum = GetCodeMetricFromMetricName(MetricName)
                    If PropSymb.CodeMetrics.ContainsKey(MetricEnum) Then
                        Try
                            Dim Value As Double = 0
                            If PropData.GetSymbol IsNot Nothing Then _
                                Value += PropData.GetSymbol.CodeMetrics.Item(MetricEnum)
                            If PropData.LetSymbol IsNot Nothing Then _
                                Value += PropData.LetSymbol.CodeMetrics.Item(MetricEnum)
                            If PropData.SetSymbol IsNot Nothing Then _
                                Value += PropData.SetSymbol.CodeMetrics.Item(MetricEnum)
                            ' If an accessor lacks the key, Item throws and that metric's cell is
                            ' left empty.
                            Row(AllMetrics(MetricName).Title) = Value
                        Catch ex As Exception
                            '---- key not found
                        End Try
                    End If
                Next
            Else
                ' Symbols without metrics, or of any kind not in the list such as fields or
                ' events, get no row.
                If Sym.CodeMetrics Is Nothing OrElse
                    Array.IndexOf({SymbolKind.Form, SymbolKind.Function, SymbolKind.Sub,
                                   SymbolKind.Module, SymbolKind.Project, SymbolKind.Property,
                                   SymbolKind.Solution, SymbolKind.UserControl, SymbolKind.Class}, Sym.Kind) <= -1 _
                    Then
                    Exit Sub
                End If
                AddSymbolMetricsToRow(Sym, Row)
            End If
        End If
        ' For solutions, projects and items, the rows of all descendants are already in the table
        ' at this point.
        table.Rows.Add(Row)
    End Sub

    '============================================================================
    ' INNER CLASSES
    '============================================================================

    Private Class CodeMetricComparer
        Implements IComparer(Of VBSymbol)
        Public ReadOnly Descending As Boolean
        Public ReadOnly SortKey As CodeMetric

        Public Sub New(sortKey As CodeMetric, descending As Boolean)
            Me.SortKey = sortKey
            Me.Descending = descending
        End Sub

        Public Function Compare(x As VBSymbol, y As VBSymbol) As Integer Implements IComparer(Of VBSymbol).Compare
            ' Throws if either symbol has no metrics or lacks the sort key.
            Dim Ret = x.CodeMetrics.Item(SortKey).CompareTo(y.CodeMetrics.Item(SortKey))
            If Descending Then Ret = -Ret
            ' Ties are broken by FullName in ascending order, whatever the Descending setting.
            If Ret = 0 Then Ret = x.FullName.CompareTo(y.FullName)
            Return Ret
        End Function
    End Class
End Class
