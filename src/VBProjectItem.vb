' Wraps one source file of a project: the constructor reads and normalizes its text, and the
' parse, resolve and convert steps then fill and use the symbol tables, statement list and stacks
' held here. ParseStatements, ParseExpressions and Convert hand the item to their parsers and
' generators and advance progress by steps 1, 2 and 3. During parsing, PushSymbol, PeekSymbol and
' PopSymbol keep the current context, which FindSymbol checks first. UpdateCodeBlockStack tracks
' open blocks one statement at a time, and GetProcInfo holds state for each method.
' InsertTraceCode and RemoveTraceCode rewrite FileText, and SaveSourceFile and Write persist the
' source and the generated output.
Imports System.EnterpriseServices
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

Imports VBLibrary

''' <summary>
''' The debugger shows each item as its name and kind. Sorting goes through CompareTo, which orders
''' items by FileName.
''' </summary>
<DebuggerDisplay("{Name} [{Kind}]")>
Public Class VBProjectItem
    Implements IComparable

    ''' <summary>
    ''' Name of the global trace object that InsertTraceCode declares and calls and that
    ''' RemoveTraceCode strips out again.
    ''' </summary>
    Private Const APPTRACE_NAME As String = "AppTrace"
    ''' <summary>
    ''' Prefix of the local trace variable declared in each traced method. ExitMethod calls pass it
    ''' as their first argument.
    ''' </summary>
    Private Const TRACE_NAME As String = "trace_"

    ''' <summary>
    ''' These three are set only by the constructor. Solution is taken from the project, so the
    ''' project passed in must not be Nothing.
    ''' </summary>
    Public ReadOnly FileName As String
    Public ReadOnly Project As VBProject
    Public ReadOnly Solution As VBSolution

    ''' <summary>
    ''' Keys can be qualified by member, as in "Name.VB_MemberFlags", which GetMemberFlagsValue
    ''' reads. GetInstancingProperty reads the plain VB_Exposed, VB_Creatable, MultiUse and
    ''' VB_GlobalNameSpace keys.
    ''' </summary>
    Public ReadOnly Attributes As New StringDictionary(Of String)
    Public ReadOnly CompilerConstants As New VBSymbolCollection
    Public ReadOnly ControlArrays As New StringDictionary(Of List(Of VBComponent))
    Public ReadOnly EventSymbols As New VBSymbolCollection
    Public ReadOnly PrivateSymbols As New VBSymbolCollection
    Public ReadOnly PrivateTypes As New VBSymbolCollection
    Public ReadOnly Properties As New StringDictionary(Of VBPropertyData)
    Public ReadOnly PublicSymbols As New VBSymbolCollection
    ''' <summary>
    ''' Keyed by event source name. FindEventSourceName matches the start of a handler's name
    ''' against each key, followed by an underscore.
    ''' </summary>
    Public ReadOnly WithEventsSymbols As New StringDictionary2(Of VBSymbol)
    Public ReadOnly WithStack As New Stack(Of VBArgument)
    Public ReadOnly WithTextStack As New Stack(Of String)
    Public ReadOnly Resources As New ResourceDictionary
    Public ReadOnly UnsupportedControls As New VBSymbolCollection
    Public ReadOnly UnsupportedBinaryProperties As New List(Of String)
    Public ReadOnly BindableProperties As New List(Of String)
    Public ReadOnly RuntimeOnlyProperties As New List(Of String)
    Public ReadOnly ImportedNamespaces As New StringDictionary(Of Boolean)
    Public ReadOnly ImplementedInterfaces As New List(Of String)
    Public ReadOnly ImplementedWellKnownInterfaces As New StringDictionary(Of String)

    ''' <summary>
    ''' Statements is filled by ParseStatements. InsertTraceCode and
    ''' FindNextExecutableStatementIndex index into it, and UpdateCodeBlockStack receives such
    ''' lists.
    ''' </summary>
    Public ReadOnly BeforeStatements As New List(Of VBStatement)
    Public ReadOnly Statements As New List(Of VBStatement)
    ''' <summary>
    ''' Maps a delegate name to the parameter list of the event it serves. GetEventDelegateName
    ''' fills it only when the item generates event dispatchers, and reuses entries whose parameters
    ''' match.
    ''' </summary>
    Public ReadOnly EventDelegates As New StringDictionary(Of VBSymbolCollection)
    ''' <summary>
    ''' Holds the closing keyword expected for each open block, such as "end if", "next" or "loop".
    ''' UpdateCodeBlockStack pushes on openers and pops when the expected keyword arrives.
    ''' </summary>
    Public ReadOnly CodeBlockStack As New Stack(Of String)
    ''' <summary>
    ''' Callback delegates cloned by CheckCreateDelegate. They are reused when a later AddressOf
    ''' target has the same signature.
    ''' </summary>
    Public ReadOnly DelegateMethods As New VBSymbolCollection
    ''' <summary>
    ''' Keyed by lowercased Declare name. Each list holds one cloned symbol per distinct
    ''' argument-driven signature, built by CheckDeclareOverload.
    ''' </summary>
    Public ReadOnly DeclareOverloads As New Dictionary(Of String, List(Of VBSymbol))
    Public ReadOnly BackgroundComponents As New List(Of VBComponent)
    Public ReadOnly ForemostComponents As New List(Of VBComponent)
    ''' <summary>
    ''' The bound 25 gives 26 slots, because Visual Basic array bounds are inclusive.
    ''' </summary>
    Public ReadOnly ImplicitTypes(25) As String
    Public ReadOnly InferredTypes As New Dictionary(Of VBSymbol, String)
    Public TemporaryVariablePreAssignments As String = String.Empty
    Public TemporaryVariablePostAssignments As String = String.Empty

    Public NewEnumMember As String = String.Empty
    Public DefaultMemberName As String = String.Empty
    Public DataFieldProperty As String = String.Empty
    Public RequiresVBAlias As Boolean
    Public ProcessWeight As Single

    Public ReadOnly PreProcessPragmas As New List(Of VBPragma)

    Public Kind As ProjectItemKind
    Public Name As String
    Public ReadOnly ResourceFileName As String
    Public ReadOnly ResourceFileBytes As Byte()
    Public InitializeStatementIndex As Integer = -1
    Public IsSerializable As Boolean
    ''' <summary>
    ''' IsMtsClass reports True for any value other than this default.
    ''' </summary>
    Public MtsTransactionMode As TransactionOption = TransactionOption.NotSupported
    ''' <summary>
    ''' GeneratesInterface reads this together with the MissingAs modifier and the compatibility
    ''' settings.
    ''' </summary>
    Public RenderMode As ClassRenderMode = ClassRenderMode.Class
    Public ImplementsIDisposable As Boolean
    Public ExcludeMethodBody As Boolean
    Public Component As New VBComponent
    ''' <summary>
    ''' When set, SaveSourceFile leaves the source file on disk untouched.
    ''' </summary>
    Public UsesPositionalPragmas As Boolean
    Public UsesVB6LibraryDelegates As Boolean
    Public CandidateForSeparateMethod As Boolean
    Public CandidateName As String
    Public InsideSingleLineIf As Boolean
    Public SourceCode As String
    Public OptionExplicit As Boolean
    Public OptionCompare As String
    Public OptionBase As String = "0"
    Public BeforeCode As String = String.Empty
    Public SubTerminateName As String
    Public Symbol As VBSymbol

    ''' <summary>
    ''' Counts how often each static variable name has been registered by RegisterStaticVariable.
    ''' </summary>
    Private ReadOnly _localStaticVariables As New StringDictionary(Of Integer)

    ''' <summary>
    ''' One VBProcedure per method symbol, created on first request by GetProcInfo and shared by
    ''' every later call for that symbol.
    ''' </summary>
    Private ReadOnly _procInfos As New Dictionary(Of VBSymbol, VBProcedure)
    Private _existingResxFileText As String
    Private _existingResxFilename As String = String.Empty
    Private _fileText As String
    ''' <summary>
    ''' Raised by the FileText setter when the text changes, and by InsertTraceCode. Cleared by
    ''' SaveSourceFile.
    ''' </summary>
    Private _IsModified As Boolean

    ''' <summary>
    ''' Stack of symbol contexts used while parsing. FindSymbol tries the top entry before any table
    ''' lookup.
    ''' </summary>
    Private ReadOnly _symbolStack As New Stack(Of VBSymbol)

    Public Sub New(fileName As String, kind As ProjectItemKind, project As VBProject)
        Me.FileName = fileName
        Me.Kind = kind
        Me.Project = project
        Me.Solution = project.Solution
        ' A missing file is only logged here. Reading is still attempted on the next line.
        If Not File.Exists(fileName) Then Solution.LogException(ParserMessageCategory.ParsingError, My.Resources.FileNotFound, fileName)
        Dim txt As String = ParseHelpers.ProcessIncludePragmas(ParseHelpers.ReadTextFile(fileName, False), "preinclude", Me.Project.FilePath)
        ' Runs on the text before newlines are normalized, so its patterns accept both CRLF and LF
        ' endings.
        txt = Me.ProcessExcludeMethodBody(txt)
        ' A final CRLF is guaranteed, and then trailing blanks are trimmed and endings unified.
        ' For example, "a  \nb" becomes "a  \nb\r\n" and then "a\r\nb\r\n".
        If Not txt.EndsWith(vbCrLf, StringComparison.Ordinal) Then txt &= vbCrLf
        txt = Regex.Replace(txt, "[ \t]*\r?\n", vbCrLf)
        ' _fileText is still Nothing at this point, so the setter does not mark the item as
        ' modified.
        Me.FileText = txt
        ' Because the match needs a leading CRLF, a "Begin VB.MDIForm " on the very first line
        ' does not turn a form into an MDIForm.
        If kind = ProjectItemKind.Form AndAlso txt.Contains(vbCrLf & "Begin VB.MDIForm ") Then
            Me.Kind = ProjectItemKind.MDIForm
        End If
        ' Picks the binary sibling file by item kind. For any other kind, or when that file is
        ' absent, ResourceFileName and ResourceFileBytes stay Nothing.
        Dim ext As String = Nothing
        Select Case Me.Kind
            Case ProjectItemKind.DataEnvironment
                ext = Path.ChangeExtension(fileName, ".dsx")
            Case ProjectItemKind.Form, ProjectItemKind.MDIForm
                ext = Path.ChangeExtension(fileName, ".frx")
            Case ProjectItemKind.PropertyPage
                ext = Path.ChangeExtension(fileName, ".pgx")
            Case ProjectItemKind.UserControl
                ext = Path.ChangeExtension(fileName, ".ctx")
            Case ProjectItemKind.UserDocument
                ext = Path.ChangeExtension(fileName, ".dox")
        End Select
        If ext IsNot Nothing AndAlso File.Exists(ext) Then
            Me.ResourceFileName = ext
            Me.ResourceFileBytes = File.ReadAllBytes(ext)
        End If
        ' Extenders are told once the text and any resource bytes are loaded.
        ExtenderManager.Notify(OperationType.ProjectItemRead, Me.Solution, Me.Project, Me, Nothing, Nothing, Nothing)
    End Sub

    Public Function CanPeekSymbol() As Boolean
        Return _symbolStack.Count > 0
    End Function

    ''' <summary>
    ''' Returns an existing delegate in DelegateMethods whose signature matches symbol. Otherwise it
    ''' clones symbol under a new name made from the Declare name plus "_CBK" (for example
    ''' "EnumWindows_CBK"), made unique by GetAvailableName, and gives the clone the Declare's
    ''' scope.
    ''' </summary>
    Private Function CheckCreateDelegate(symbol As VBSymbol, declareSymb As VBSymbol) As VBSymbol
        ' Search existing symbols
        For Each del As VBSymbol In DelegateMethods
            If del.CompareSignature(symbol, True) Then
                ' A reused private delegate is widened to the Declare's scope, so a non-private
                ' Declare never refers to a private type.
                If del.Scope = SymbolScope.Private AndAlso declareSymb.Scope <> SymbolScope.Private Then del.Scope = declareSymb.Scope
                Return del
            End If
        Next
        ' Not found: create new symbol
        Dim name As String = OutputCode.FormatCode("§0_CBK", declareSymb.Name)
        name = DelegateMethods.GetAvailableName(name)
        ' Clone the function
        Dim del2 As VBSymbol = symbol.CreateCloneSymbol(name, Me.Symbol, True)
        del2.Scope = declareSymb.Scope
        DelegateMethods.Add(del2)
        ' Return new name
        Return del2
    End Function

    ''' <summary>
    ''' Builds a signature from the actual call arguments for a Declare with Long or Any parameters.
    ''' It returns Nothing when no parameter changes type. Otherwise it returns the stored overload
    ''' with the same signature, or registers and returns the new clone. The arguments list must
    ''' hold at least as many entries as the Declare has parameters.
    ''' </summary>
    Public Function CheckDeclareOverload(declareSymbol As VBSymbol, arguments As List(Of VBArgument)) As VBSymbol
        ' Create a symbol without arguments: this allow to test for changes
        Dim symbol As VBSymbol = declareSymbol.CreateCloneSymbol(declareSymbol.Name, declareSymbol.Parent)
        ' To be overloaded, a signature must differ in the type of at least one parameter
        Dim isOverload As Boolean
        ' The clone starts with no parameters. Each loop pass adds one cloned parameter, retyped
        ' when the argument demands it.
        For index = 0 To declareSymbol.ParametersCount - 1
            Dim parameter As VBSymbol = declareSymbol.Parameters(index)
            Dim argument As VBArgument = arguments(index)
            Dim cloneParameter As VBSymbol = parameter.CreateCloneSymbol(parameter.Name, symbol, False)
            ' A Long or Any parameter given an "AddressOf" argument is retyped to a callback
            ' delegate passed ByVal. The return symbol is then flagged as able to contain an
            ' object.
            If IsAnyOf(parameter.TypeName, "Long", "Any") _
                    AndAlso EqualStrings(argument.Symbol.Name, "AddressOf") Then
                ' Found delegate
                isOverload = True
                Dim delegateArg As VBArgument = argument.Operands(0)
                Dim delegateSymbol As VBSymbol = CheckCreateDelegate(delegateArg.GetRightmostOperand().Symbol, declareSymbol)
                cloneParameter.TypeName = delegateSymbol.Name
                cloneParameter.TypeSymbol = delegateSymbol
                cloneParameter.SetModifiers(SymbolModifiers.ByVal)
                cloneParameter.ClearModifiers(SymbolModifiers.ByRef)
                symbol.SetModifiers(SymbolModifiers.CanContainObject)
            ElseIf EqualStrings(parameter.TypeName, "Any") Then
                isOverload = True
                Dim typeSymb As VBSymbol = argument.GetTypeSymbol(Me)
                Dim text As String = argument.Symbol.Name
                If text = "byval" AndAlso argument.Operands.Count = 1 Then text = argument.Operands(0).Symbol.Name
                If text = "String*" Then
                    typeSymb = VBSymbols.VB6String
                ElseIf typeSymb.Name = "Integer" AndAlso Regex.IsMatch(text, "^(\d+|&H[0-9A-Fa-f]+)$") Then
                    typeSymb = VBSymbols.VB6Long
                End If
                cloneParameter.TypeName = typeSymb.Name
                cloneParameter.TypeSymbol = typeSymb
                ' ByVal comes from either the declared parameter or a "ByVal" written at the call
                ' site.
                If parameter.TestModifiers(SymbolModifiers.ByVal) OrElse EqualStrings(argument.Symbol.Name, "ByVal") Then
                    cloneParameter.SetModifiers(SymbolModifiers.ByVal)
                    cloneParameter.ClearModifiers(SymbolModifiers.ByRef)
                End If
            End If
        Next
        ' Only if overloaded
        If Not isOverload Then Return Nothing
        ' Try to find designated symbol
        Dim name As String = symbol.Name.ToLower
        Dim list As List(Of VBSymbol) = Nothing
        If Not DeclareOverloads.TryGetValue(name, list) Then
            ' Entry for this name does not exist: create new
            list = New List(Of VBSymbol) From {symbol}
            DeclareOverloads.Add(name, list)
            Return symbol
        End If
        ' Entry exists, check for signature
        Dim comparedSymbols As List(Of VBSymbol) = symbol.CompareSignatures(list, True)
        If comparedSymbols.Count > 0 Then
            ' Found: use that symbol
            Return comparedSymbols(0)
        Else
            ' Not found: add new
            list.Add(symbol)
            Return symbol
        End If
    End Function

    ''' <summary>
    ''' Uses String.CompareTo, which compares by the current culture. DirectCast throws if obj is
    ''' not a VBProjectItem.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim otherItem As VBProjectItem = DirectCast(obj, VBProjectItem)
        Return Me.FileName.CompareTo(otherItem.FileName)
    End Function

    ''' <summary>
    ''' Generates the code text, plus designer and resource text for items with a designer, forcing
    ''' a garbage collection before each generator. It may also append an empty Sub Main module.
    ''' </summary>
    Public Sub Convert()
        Solution.LogInfo(My.Resources.Converting, FileName)
        DebugHelpers.GCCollect(1)
        Dim codeGen As New CodeGenerator(Me)
        Me.NetCodeText = codeGen.Convert
        If Me.HasDesigner Then
            DebugHelpers.GCCollect(1)
            Dim formGen As New FormGenerator(Me)
            Me.NetDesignerText = formGen.GenerateFormCode
            Me.NetResourcesText = formGen.GenerateResourceCode
        End If
        ' GenerateEmptySubMain fills SubMainModule, so once one item has appended the empty
        ' module, the Length check fails for every later item in the project.
        If Me.Project.SubMainModule.Length <= 0 _
                AndAlso Not Me.Symbol.GetBooleanPragma("excludecurrentfile", False) _
                AndAlso Me.Project.UsesSubMain AndAlso Not Me.Project.RenderAsDll Then
            Me.NetCodeText &= Me.GenerateEmptySubMain
        End If
        Me.Solution.AdvanceProgress(Me, 3)
        ExtenderManager.Notify(OperationType.ProjectItemConvertCompleted, Me.Solution, Me.Project, Me, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Resolves a handler name such as "Command1_Click" against the WithEvents keys, ignoring case.
    ''' It returns "Command1" and sets eventName to "Click", renamed to the event symbol's own name
    ''' when one is found. It returns Nothing when the name has no underscore or nothing matches.
    ''' </summary>
    Public Function FindEventSourceName(methodSymbol As VBSymbol, Optional ByRef eventName As String = Nothing, Optional includeControlArrays As Boolean = False) As String
        If methodSymbol.Name.ContainsChar("_"c) Then
            Dim methName As String = methodSymbol.Name.ToLower
            For Each pair As KeyValuePair(Of String, VBSymbol) In Me.WithEventsSymbols
                Dim sourceName As String = pair.Key
                If methName.StartsWith(sourceName.ToLower & "_", StringComparison.Ordinal) Then
                    eventName = methodSymbol.Name.Substring(sourceName.Length + 1)
                    ' For a Function, SpecialRulesManager.RenameEvent may rename the event. A
                    ' Nothing result means the method is not treated as a handler at all.
                    If methodSymbol.IsFunction Then
                        Dim formSymb As VBSymbol = Me.FindSymbol(sourceName).EvalTypeSymbol(Me)
                        If SpecialRulesManager.RenameEvent(formSymb, methodSymbol, eventName) Is Nothing Then Return Nothing
                    End If
                    Dim symb As VBSymbol = pair.Value.EvalTypeSymbol(Me)
                    ' Form, user control and user document sources with no evaluated type fall
                    ' back to this item's own symbol.
                    If symb Is Nothing Then If pair.Value.Kind = SymbolKind.Form OrElse pair.Value.Kind = SymbolKind.UserControl OrElse pair.Value.Kind = SymbolKind.UserDocument Then symb = Me.Symbol
                    If symb IsNot Nothing Then
                        Dim evtSymb As VBSymbol = symb.GetChildEventSymbol(eventName)
                        If evtSymb IsNot Nothing Then
                            ' A matching prefix with the wrong parameter list moves on to the next
                            ' source. When the type has no such event, the prefix match alone is
                            ' accepted.
                            If Not methodSymbol.Parameters.IsEqual(evtSymb.Parameters, Me, True) Then Continue For
                            eventName = evtSymb.Name
                        End If
                    End If
                    Return sourceName
                End If
            Next
            ' Control arrays match by name prefix only, with no parameter check.
            If includeControlArrays Then
                For Each sourceName As String In Me.ControlArrays.Keys
                    If methName.StartsWith(sourceName.ToLower & "_", StringComparison.Ordinal) Then
                        eventName = methodSymbol.Name.Substring(sourceName.Length + 1)
                        Return sourceName
                    End If
                Next
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Splits an implementing method name such as "IFoo_Bar" into the interface "IFoo" and the
    ''' member's NetName. A method returning stdole.IEnumVariant maps to "GetEnumerator" when the
    ''' interface has that member. It returns Nothing otherwise.
    ''' </summary>
    Public Function FindInterfaceName(methodSymbol As VBSymbol, Optional ByRef interfaceMember As String = Nothing) As String
        If methodSymbol.Name.ContainsChar("_"c) Then
            Dim methName As String = methodSymbol.Name.ToLower
            For Each intfName As String In Me.ImplementedInterfaces
                Dim intfSymb As VBSymbol = Me.FindSymbol(intfName, includeTypes:=True)
                If intfSymb IsNot Nothing Then
                    Dim name As String = intfSymb.Name
                    If methName.StartsWith(name.ToLower & "_", StringComparison.Ordinal) Then
                        interfaceMember = methodSymbol.Name.Substring(name.Length + 1)
                        Dim memberSymbol As VBSymbol = intfSymb.Symbols(interfaceMember)
                        If memberSymbol IsNot Nothing Then
                            interfaceMember = memberSymbol.NetName
                            Return name
                        ElseIf EqualStrings(methodSymbol.TypeName, "stdole.IEnumVariant") AndAlso intfSymb.Symbols("GetEnumerator") IsNot Nothing Then
                            interfaceMember = "GetEnumerator"
                            Return name
                        End If
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Scans forward from statIndex, skipping remarks, empty statements and "on error". It returns
    ''' the index of the first statement that would run next, or statIndex itself when none is
    ''' found. When labelsAreExecutable is set, a label is returned at any nesting depth.
    ''' </summary>
    Public Function FindNextExecutableStatementIndex(statIndex As Integer, insideSingleLineIf As Boolean, labelsAreExecutable As Boolean, Optional ByRef foundNonEmptyStatements As Boolean = False) As Integer
        Dim nestedCount As Integer = 0
        ' A value of -1 means no single-line If is pending. Starting at 0 means that when the
        ' current physical line ends, nesting resets to 0.
        Dim singleLineIfCount As Integer = If(insideSingleLineIf, 0, -1)
        foundNonEmptyStatements = False
        For index = statIndex + 1 To Me.Statements.Count - 1
            Dim stat As VBStatement = Me.Statements(index)
            Dim keyword As String = stat.Keyword
            Dim isRemarkOrEmpty As Boolean = stat.IsRemarkOrEmpty(True)
            If Not isRemarkOrEmpty AndAlso keyword <> "on error" Then
                If keyword = "label§" Then
                    If labelsAreExecutable Then Return index
                ElseIf nestedCount = 0 AndAlso IsAnyOf(keyword, "elseif", "else", "case", "case else") Then
                    nestedCount += 1
                ElseIf nestedCount > 0 AndAlso IsAnyOf(keyword, "if", "select case") Then
                    nestedCount += 1
                ElseIf nestedCount > 0 AndAlso IsAnyOf(keyword, "if§") Then
                    If singleLineIfCount < 0 Then singleLineIfCount = nestedCount
                ElseIf IsAnyOf(keyword, "end if", "end select") Then
                    If nestedCount > 0 Then nestedCount -= 1
                ElseIf nestedCount = 0 Then
                    Return index
                End If
            End If
            ' Single-line if handling
            If singleLineIfCount >= 0 AndAlso stat.Delimiter = vbCrLf Then
                nestedCount = singleLineIfCount
                singleLineIfCount = -1
            End If
            ' Also counts statements that were skipped, such as "on error" and nested branch
            ' bodies.
            If Not isRemarkOrEmpty Then foundNonEmptyStatements = True
        Next index
        Return statIndex
    End Function

    ''' <summary>
    ''' A dotted name such as "A.B.C" is resolved by first finding "A.B" as a type context and then
    ''' looking up "C" in it. Without a context, the search order is: the top of the symbol stack,
    ''' private symbols, public symbols other than enums, form and data environment instances,
    ''' public enum items, modules, public symbols of other modules, referenced projects, and
    ''' finally a retry as a type search.
    ''' </summary>
    Public Function FindSymbol(name As String, Optional context As VBSymbol = Nothing, Optional includeTypes As Boolean = False, Optional parseContext As VBSymbol = Nothing, Optional nextToken As String = "") As VBSymbol
        Dim symb As VBSymbol = Nothing
        Dim posit As Integer = name.LastIndexOf("."c)
        If posit >= 0 Then
            ' Find context for specific symbol
            Dim ctxName As String = name.Substring(0, posit)
            ' Find in operating context
            context = Me.FindSymbol(ctxName, context, True)
            name = name.Substring(posit + 1)
        End If
        ' The current parse context wins over every table, but only when no explicit context or
        ' the same context was given.
        If Not includeTypes AndAlso Me.CanPeekSymbol() Then
            If context Is Nothing OrElse context Is Me.PeekSymbol Then
                ' Try operating context first, full name later
                Dim current As VBSymbol = Me.PeekSymbol
                If current.HasSymbols AndAlso current.Symbols.TryGetValue(name, symb) Then Return symb
            End If
        End If
        If context Is Nothing Then
            If Not includeTypes Then
                ' Private definitions have maximum priority, but should not be evaluated in nested contexts
                If Me.PrivateSymbols.TryGetValue(name, symb) Then Return symb
                ' Check public definitions
                If Me.PublicSymbols.TryGetValue(name, symb) AndAlso symb.Kind <> SymbolKind.Enum Then Return symb
                If Me.Project.FormInstances.TryGetValue(name, symb) Then Return symb
                If Me.Project.DataEnvironmentInstances.TryGetValue(name, symb) Then Return symb
                If Me.Project.PublicEnumItems.TryGetValue(name, symb) Then Return symb
                ' Modules are also referenced by name
                If Me.Project.PublicTypes.TryGetValue(name, symb) Then
                    If symb.Kind = SymbolKind.Module Then Return symb
                End If
                ' Search other items of the project for public symbols
                For Each item As VBProjectItem In Me.Project.ProjectItems
                    ' Only modules expose their public symbols without qualification. Classes and
                    ' forms in the same project are not searched here.
                    If Not item Is Me AndAlso item.Kind = ProjectItemKind.Module Then
                        If item.PublicSymbols.TryGetValue(name, symb) Then Return symb
                    End If
                Next item
                ' Or other items of referenced projects
                For Each reference As VBProjectReference In Me.Project.ProjectReferences
                    If reference.PublicSymbols.TryGetValue(name, symb) Then
                        ' An enum item followed by "." is skipped, so a following member access
                        ' does not bind to that item.
                        If symb.Kind <> SymbolKind.EnumItem OrElse nextToken <> "." Then
                            reference.Symbol.SetModifiers(SymbolModifiers.Referenced)
                            Return symb
                        End If
                    End If
                Next
                For Each reference As VBProjectReference In Me.Project.ProjectReferences
                    ' Native .NET enums can also be written in the "Enum_Item" form.
                    If Me.TryGetEnumSymbolInNetAssembly(reference, name, symb) Then Return symb
                Next
                ' Try full search for types
                Return Me.FindSymbol(name, context, True)
            Else
                ' Fixed-length strings share one key. For example, "String*20" is looked up as
                ' "String*".
                If name.StartsWith("String*", StringComparison.Ordinal) Then name = "String*"
                If VBSymbols.PrimitiveTypes.TryGetValue(name, symb) Then Return symb
                If Me.PrivateTypes.TryGetValue(name, symb) Then Return symb
                If Me.Project.PublicTypes.TryGetValue(name, symb) Then Return symb
                If EqualStrings(name, Me.Project.Name) Then Return Me.Project.Symbol
                For Each reference As VBProjectReference In Me.Project.ProjectReferences
                    If IsAnyOf(name, reference.Name, reference.NamespaceName, reference.FullNetName) Then
                        Return reference.Symbol
                    ElseIf reference.TypeSymbols.TryGetValue(name, symb) Then
                        reference.Symbol.SetModifiers(SymbolModifiers.Referenced)
                        Return symb
                    End If
                Next
            End If
        ElseIf context.Kind = SymbolKind.Enum Then
            ' Local enum members are tried first, then a native assembly enum found through the
            ' reference that defines the context's .NET type.
            If context.Symbols.TryGetValue(name, symb) Then Return symb
            Dim reference As VBProjectReference = Me.Project.GetProjectReferenceFromType(TryCast(context.Value, Type))
            If Me.TryGetEnumSymbolInNetAssembly(reference, name, symb) Then Return symb
        ElseIf context.IsProjectItem Then
            ' Global symbol search
            Dim prjItem As VBProjectItem = context.GetProjectItem
            If prjItem.PublicSymbols.TryGetValue(name, symb) Then Return symb
            ' Private members of another item are visible only when that item is the parse context
            ' itself.
            If context Is parseContext AndAlso prjItem.PrivateSymbols.TryGetValue(name, symb) Then Return symb
        ElseIf context.IsControlArray AndAlso IsAnyOf(name, "LBound", "UBound", "Count", "Item") Then
            ' Property of control arrays
            Return context.Symbols(name)
        ElseIf context.NetType Is ExternalObjectsHelpers.DefaultUserControlType Then
            Return context.TypeSymbol.Symbols(name)
        Else
            Select Case context.Kind
                Case SymbolKind.Component
                    ' A component whose type evaluates to itself is searched directly. Otherwise
                    ' the lookup repeats inside its evaluated type.
                    Dim typeSymb As VBSymbol = context.EvalTypeSymbol(Me)
                    If context Is typeSymb Then
                        Return typeSymb.Symbols(name)
                    Else
                        If ConditionalBreak(0) Then Stop
                        Return Me.FindSymbol(name, typeSymb)
                    End If
                Case SymbolKind.ClassVar, SymbolKind.LocalVar, SymbolKind.Parameter, SymbolKind.Function, SymbolKind.TypeItem, SymbolKind.Property
                    ' Members of variables, parameters, functions and properties are looked up in
                    ' the type assumed for them.
                    Dim typeSymb As VBSymbol = context.EvalAssumedTypeSymbol(Me)
                    Return Me.FindSymbol(name, typeSymb)
                Case SymbolKind.Form, SymbolKind.UserControl, SymbolKind.DataEnvironment
                    Return context.Symbols(name)
                Case SymbolKind.PrjReference
                    Dim reference As VBProjectReference = DirectCast(context.Value, VBProjectReference)
                    ' Mark the reference as having been used in a symbol
                    reference.Symbol.SetModifiers(SymbolModifiers.Referenced)
                    If includeTypes AndAlso reference.TypeSymbols.TryGetValue(name, symb) Then Return symb
                    If reference.PublicSymbols.TryGetValue(name, symb) AndAlso (symb.Kind <> SymbolKind.EnumItem OrElse nextToken <> ".") Then Return symb
                    ' AndAlso binds tighter than OrElse. Type symbols are tried here only when
                    ' includeTypes is False, while the native enum fallback is always tried.
                    If Not includeTypes AndAlso reference.TypeSymbols.TryGetValue(name, symb) OrElse Me.TryGetEnumSymbolInNetAssembly(reference, name, symb) Then Return symb
                Case SymbolKind.Project
                    ' Try local types (with qualified name), then global types (as above)
                    If DirectCast(context.Value, VBProject).PublicTypes.TryGetValue(name, symb) Then Return symb
                    ' A type not found in the named project falls back to this item's own project.
                    Return Me.Project.PublicTypes(name)
                Case Else
                    ' Try types defined inside a class (predefined or options)
                    If context.Symbols.TryGetValue(name, symb) Then Return symb
                    ' Types that support late binding return Nothing instead of failing, since
                    ' their members cannot be known here.
                    If VBSymbols.TypeSupportsLateBinding(context.Name) Then Return Nothing
            End Select
        End If

        ' In items rendered as user controls, "Size" is redirected to "Size6" when no explicit
        ' context or this item's context is given.
        If IsAnyOf(name, "Size") Then
            If context Is Nothing OrElse context Is Me.Symbol Then
                If Me.RendersAsUserControl Then Return Me.FindSymbol(name & "6", context)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves name only through FindSymbol's type path (includeTypes True, no context). A missing
    ''' or non-class result is returned as is.
    ''' </summary>
    Public Function FindTypeSymbol(name As String, Optional context As VBSymbol = Nothing) As VBSymbol
        Dim typeSymb As VBSymbol = Me.FindSymbol(name, includeTypes:=True)
        If typeSymb Is Nothing OrElse Not typeSymb.IsClass Then If ConditionalBreak(0) Then Stop
        Return typeSymb
    End Function

    ''' <summary>
    ''' Fills Project.SubMainModule as a side effect. That is what stops Convert from appending
    ''' another empty module for later items.
    ''' </summary>
    Friend Function GenerateEmptySubMain() As String
        ' Several projects can be declared in the same solution as startup objects;
        ' Only one can be explicitly designated as main project
        Me.Project.SubMainModule = "SubMainModule"
        Return OutputCode.FormatCode("§n§nModule §0§n§t' Added by VB Migration Tool§n§tSub Main()§n§tEnd Sub§nEnd Module§n", Me.Project.SubMainModule)
    End Function

    Public Function GenerateEventDispatchers() As Boolean
        Return Me.RendersAsUserControl AndAlso Me.Symbol.GetBooleanPragma("generateeventdispatchers", True)
    End Function

    ''' <summary>
    ''' An interface is produced for the Interface render modes, when another class implements this
    ''' one (the MissingAs modifier set by ResolveSymbolTypes), or when compatibility must be
    ''' preserved and a NewEnum member exists.
    ''' </summary>
    Public Function GeneratesInterface() As Boolean
        Return Me.RenderMode = ClassRenderMode.ClassAndInterface OrElse Me.RenderMode = ClassRenderMode.Interface _
                OrElse Me.Symbol.TestModifiers(SymbolModifiers.MissingAs) _
                OrElse Me.MustPreserveCompatibility AndAlso Not String.IsNullOrEmpty(Me.NewEnumMember)
    End Function

    Public Function GetAttributeValue(propName As String, defaultValue As String) As String
        Return Me.Attributes.GetValue(propName, defaultValue)
    End Function

    ''' <summary>
    ''' Finds a delegate for the event's parameters in this order: a VB6 library handler, this
    ''' class's EventDelegates, and the project's EventDelegates (skipped when dispatchers are
    ''' generated). Otherwise it creates one if allowed. nsName reports the namespace of the result.
    ''' It returns an empty string when nothing matches and createIfNotFound is False.
    ''' </summary>
    Public Function GetEventDelegateName(eventSymbol As VBSymbol, createIfNotFound As Boolean, Optional ByRef insideVB6Library As Boolean = False, Optional ByRef nsName As String = Nothing) As String
        Dim evtParams As VBSymbolCollection = eventSymbol.Parameters
        Dim delegateName As String = GetVB6EventDelegateName(evtParams)
        If delegateName.Length > 0 Then
            insideVB6Library = True
            Dim fullname As String = Types.VB6EventHandler.FullName
            ' The namespace is everything before the last dot of the VB6EventHandler type's full
            ' name.
            nsName = fullname.Substring(0, fullname.LastIndexOf("."c))
            Return delegateName
        End If
        Dim commonNsName As String = OutputCode.FormatCode("§0.§1", Me.Project.NetName, Me.Symbol.NetName)
        nsName = commonNsName
        ' Is a delegate signature equal to the one required by this event?
        For Each pair As KeyValuePair(Of String, VBSymbolCollection) In Me.EventDelegates
            If evtParams.IsEqual(pair.Value, Me, False) Then Return pair.Key
        Next
        ' No, try again with the whole project
        If Not Me.GenerateEventDispatchers Then
            nsName = Me.Project.NetName
            For Each pair As KeyValuePair(Of String, VBSymbolCollection) In Me.Project.EventDelegates
                If evtParams.IsEqual(pair.Value, Me, False) Then Return pair.Key
            Next
        End If
        ' No delegate exists for this signature, create one from scratch
        If createIfNotFound Then
            ' A new delegate is named after the event, for example "Click" gives
            ' "ClickEventHandler". With dispatchers it is stored in this class. Otherwise it is
            ' stored in the project, with a numeric suffix such as "Click1EventHandler" when the
            ' plain name is taken.
            delegateName = eventSymbol.NetName & "EventHandler"
            If Me.GenerateEventDispatchers Then
                ' (as part of a class)
                Me.EventDelegates.Add(delegateName, evtParams)
                nsName = commonNsName
            ElseIf Me.Project.EventDelegates.ContainsKey(delegateName) Then
                ' (as part of a project): look for an available name
                For suffix = 1 To 1000
                    Dim candidate As String = OutputCode.FormatString("§0§1EventHandler", eventSymbol.NetName, suffix, "EventHandler")
                    If Not Me.Project.EventDelegates.ContainsKey(candidate) Then
                        delegateName = candidate
                        Exit For
                    End If
                Next
                Me.Project.EventDelegates.Add(delegateName, evtParams)
                nsName = Me.Project.NetName
            Else
                Me.Project.EventDelegates.Add(delegateName, evtParams)
                nsName = Me.Project.NetName
            End If
        End If
        Return delegateName
    End Function

    Public Function GetInstancingProperty() As String
        ' Checked in order. A non-exposed class is Private, an exposed but non-creatable one is
        ' PublicNotCreatable, and a creatable one is MultiUse or SingleUse, prefixed with "Global"
        ' when VB_GlobalNameSpace is "True". The comparisons are exact string matches.
        If GetAttributeValue("VB_Exposed", "False") = "False" Then
            Return "Private"
        ElseIf GetAttributeValue("VB_Creatable", "False") = "False" Then
            Return "PublicNotCreatable"
        Else
            Dim multi As String = If(GetAttributeValue("MultiUse", "-1") = "-1", "MultiUse", "SingleUse")
            If GetAttributeValue("VB_GlobalNameSpace", "False") = "True" Then
                multi = "Global" & multi
            End If
            Return multi
        End If
    End Function

    ''' <summary>
    ''' Reads VB_VarMemberFlags for class variables and VB_MemberFlags for other members, parsed as
    ''' hexadecimal. For example, "40" gives 64. A missing or non-hex value gives 0.
    ''' </summary>
    Public Function GetMemberFlagsValue(symbol As VBSymbol) As Integer
        Dim attrValue As String = Nothing
        Dim name As String
        If symbol.Kind = SymbolKind.ClassVar Then
            name = symbol.Name & ".VB_VarMemberFlags"
        Else
            name = symbol.Name & ".VB_MemberFlags"
        End If
        If Me.Attributes.TryGetValue(name, attrValue) AndAlso Regex.IsMatch(attrValue, "^[A-Fa-f0-9]+$") Then
            Return System.Convert.ToInt32(attrValue, 16)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Builds ", a, b" style text from the scalar, non-array parameters, so it can follow a first
    ''' argument directly. The function or property-get name is appended when includeReturnValue is
    ''' set. A method with no such parameters gives an empty string.
    ''' </summary>
    Private Function GetMethodParameterNames(method As VBSymbol, includeReturnValue As Boolean) As String
        Dim builder As New StringBuilder
        For Each parameter As VBSymbol In method.Parameters
            If parameter.IsScalar AndAlso Not parameter.IsArray Then
                builder.Append(", " & parameter.Name)
                If parameter.IsArray Then builder.Append("()")
            End If
        Next parameter
        If includeReturnValue AndAlso method.IsKindOf(SymbolKind.Function, SymbolKind.PropertyGet) AndAlso method.IsScalar AndAlso Not method.IsArray Then builder.Append(", " & method.Name)
        Return builder.ToString
    End Function

    Public Function GetNetClassName() As String
        Dim netName As String = Me.Symbol.NetName
        If Me.GeneratesInterface Then
            ' When an interface is generated the class needs a distinct name. For example, "[Foo]"
            ' becomes "FooClass".
            Return TranslateHelpers.DropSquareBrackets(netName) & "Class"
        End If
        Return netName
    End Function

    ''' <summary>
    ''' Creates and stores the VBProcedure on first request, so UpdateCodeBlockStack and other
    ''' callers share its state for the same method.
    ''' </summary>
    Public Function GetProcInfo(methodSymbol As VBSymbol) As VBProcedure
        Dim proc As VBProcedure = Nothing
        If Not Me._procInfos.TryGetValue(methodSymbol, proc) Then
            proc = New VBProcedure
            Me._procInfos.Add(methodSymbol, proc)
        End If
        Return proc
    End Function

    ''' <summary>
    ''' Returns Nothing when the property is not recorded.
    ''' </summary>
    Public Function GetProperty(propName As String) As VBPropertyData
        Dim propData As VBPropertyData = Nothing
        Me.Properties.TryGetValue(propName, propData)
        Return propData
    End Function

    ''' <summary>
    ''' Maps each event parameter to a .NET type, making it by-reference unless declared ByVal, and
    ''' looks for a dispatcher type with a public instance EventHandler method that binds exactly.
    ''' It returns an empty string when any parameter type cannot be mapped or no dispatcher fits.
    ''' </summary>
    Private Function GetVB6EventDelegateName(eventParams As VBSymbolCollection) As String
        ' Collect param types
        Dim paramTypes As New List(Of Type)
        For Each parameter As VBSymbol In eventParams
            Dim typ As Type = ConvertTypeNameToNetType(parameter.TypeName, Nothing, False)
            If typ Is Nothing Then Return String.Empty
            If Not parameter.TestModifiers(SymbolModifiers.ByVal) Then typ = typ.MakeByRefType()
            paramTypes.Add(typ)
        Next parameter
        Dim types() As Type = paramTypes.ToArray
        ' Is one of VB6's standard event dispatchers compatible with this list of types?
        For Each mt As Type In TranslateHelpers.EventDispatchers
            If mt.GetMethod("EventHandler", BindingFlags.ExactBinding Or BindingFlags.Instance Or BindingFlags.Public, Nothing, types, Nothing) IsNot Nothing Then
                ' Yes: return name
                Dim nm As String = mt.FullName.Replace("EventDispatcher", "EventHandler")
                If nm.StartsWith(VBMigration.Types.VB6EventDispatcher.Namespace & ".", StringComparison.Ordinal) Then nm = nm.Substring(VBMigration.Types.VB6EventDispatcher.Namespace.Length + 1)
                Return nm
            End If
        Next mt
        ' No: not in VB6 library
        Return String.Empty
    End Function

    ''' <summary>
    ''' Scans the generated code line by line, turning each line whose warning kind matches filter
    ''' into a VBWarning with its 1-based line number. The warnings are grouped by WarningID.
    ''' </summary>
    Public Function GetWarningGroups(Optional filter As WarningKind = WarningKind.All) As Dictionary(Of String, List(Of VBWarning))
        Dim res As New Dictionary(Of String, List(Of VBWarning))
        Dim splitter As New LineSplitter(Me.NetCodeText)
        For index As Integer = 0 To splitter.Length - 1
            If (VBWarning.GetWarningKind(splitter(index)) And filter) <> 0 Then
                Dim warning As New VBWarning(Me, index + 1, splitter(index))
                Dim groupList As List(Of VBWarning) = Nothing
                If Not res.TryGetValue(warning.WarningID, groupList) Then
                    groupList = New List(Of VBWarning)
                    res.Add(warning.WarningID, groupList)
                End If
                groupList.Add(warning)
            End If
        Next index
        Return res
    End Function

    ''' <summary>
    ''' Same scan as GetWarningGroups, returned as a flat array in line order.
    ''' </summary>
    Public Function GetWarnings(Optional filter As WarningKind = WarningKind.All) As VBWarning()
        Dim res As New List(Of VBWarning)
        Dim splitter As New LineSplitter(Me.NetCodeText)
        For index As Integer = 0 To splitter.Length - 1
            If (VBWarning.GetWarningKind(splitter(index)) And filter) <> 0 Then
                Dim warning As New VBWarning(Me, index + 1, splitter(index))
                res.Add(warning)
            End If
        Next index
        Return res.ToArray
    End Function

    ''' <summary>
    ''' Injects an EnterMethod call at the start of each Sub, Function and Property body and an
    ''' ExitMethod call before each End or Exit. It works backward through the statements so that
    ''' earlier insertion offsets stay valid. insertAppTrace is shared across calls, so the global
    ''' AppTrace declaration goes into only the first module processed.
    ''' </summary>
    Public Sub InsertTraceCode(ByRef insertAppTrace As Boolean)
        Try
            VBPragmas.Disabled = True
            If Me.Statements.Count = 0 Then Me.ParseStatements()
        Finally
            VBPragmas.Disabled = False
        End Try
        ' Retrieve eligible methods
        Dim symbolsList As New List(Of VBSymbol)
        For Each stat As VBStatement In Me.Statements
            Select Case stat.Keyword
                Case "sub", "function", "property get", "property let", "property set"
                    symbolsList.Add(stat.Symbols(0))
            End Select
        Next stat
        ' Prepare global definition
        Dim glbCode As String = OutputCode.FormatCode("Public §0 As New VB6AppTrace§n§n", APPTRACE_NAME)
        ' An item with no methods gets only the global declaration, and only if it is the first
        ' module to reach here.
        If symbolsList.Count = 0 Then
            ' No inner coding: skip globals only if it already existed
            If insertAppTrace AndAlso Me.Kind = ProjectItemKind.Module Then
                Me.FileText &= glbCode
                insertAppTrace = False
            End If
            Return
        End If
        ' Compute delta from current position from original text
        Dim delta As Integer = Me.FileText.Length - Me.SourceCode.Length
        Dim fileLines As String() = SplitLines(Me.FileText)
        Dim lineIdx As Integer = fileLines.Length - 1
        Dim argsDelta As Integer = 0
        Dim symbIndex As Integer = symbolsList.Count - 1
        Dim currSymbol As VBSymbol = symbolsList(symbIndex)
        Dim builder As New StringBuilder(Me.FileText)
        Dim lineSnapshot As String = Nothing
        For statIndex = Me.Statements.Count - 1 To 0 Step -1
            Dim stat As VBStatement = Me.Statements(statIndex)
            Dim code As String = String.Empty
            Dim skipLines As Integer = 0
            ' Each physical line's text is saved when its last statement is reached, which in
            ' reverse order comes first.
            If stat.Delimiter = vbCrLf Then lineSnapshot = builder.ToString
            Select Case stat.Keyword
                Case "end sub", "end function", "end property"
                    ' An End gets a full ExitMethod line before it, with the return value name
                    ' included.
                    code = OutputCode.FormatCode("§t§0.ExitMethod trace_§1§n", APPTRACE_NAME, Me.GetMethodParameterNames(currSymbol, True))
                Case "exit sub", "exit function", "exit property"
                    ' An Exit gets ExitMethod followed by ": ", so it sits on the same line just
                    ' before the Exit statement.
                    code = OutputCode.FormatCode("§0.ExitMethod trace_§1: ", APPTRACE_NAME, Me.GetMethodParameterNames(currSymbol, True))
                Case "sub", "function", "property get", "property let", "property set"
                    ' Take into account optional parameters that could take more than one line
                    Dim namePrefix As String = String.Empty
                    ' "property get" becomes the prefix "get_", because Substring(9) drops
                    ' "property ". For example, EnterMethod("Module1.get_Value" , a).
                    If stat.Keyword.StartsWith("property", StringComparison.Ordinal) Then namePrefix = stat.Keyword.Substring(9) & "_"
                    code = OutputCode.FormatCode("§tDim §0 As VB6MethodTrace: Set §0 = §1.EnterMethod(""§2.§3§4"" §5)§n§n", TRACE_NAME, APPTRACE_NAME, Me.Name, namePrefix, currSymbol.Name, Me.GetMethodParameterNames(currSymbol, False))
                    ' Scans fileLines backward for the header line, matched by its text up to "(".
                    ' The length of each "Attribute " line passed on the way, plus 2 for CRLF, is
                    ' added to skipLines.
                    Dim index As Integer = stat.Text.IndexOf("("c)
                    If index > 0 Then
                        Dim subText As String = stat.Text.Substring(0, index + 1)
                        While lineIdx > 0
                            Dim line As String = fileLines(lineIdx)
                            lineIdx -= 1
                            If line.StartsWith(subText, StringComparison.Ordinal) Then
                                Exit While
                            ElseIf line.StartsWith("Attribute ", StringComparison.Ordinal) Then
                                skipLines += line.Length + 2
                            End If
                        End While
                    End If
                    ' The EnterMethod call goes before the first body statement. That is the next
                    ' statement, or the one after it when the header does not end its line.
                    stat = Me.Statements(statIndex + 1)
                    If Me.Statements(statIndex).Delimiter <> vbCrLf Then stat = Me.Statements(statIndex + 2)
                    ' Walking backward, the next header met belongs to the previous method in
                    ' symbolsList.
                    symbIndex -= 1
                    If symbIndex >= 0 Then currSymbol = symbolsList(symbIndex)
                Case "raiseevent"
                    ' A RaiseEvent in the middle of a line restores the text saved at that line's
                    ' end, dropping trace code just inserted after it on the same line.
                    If stat.Delimiter <> vbCrLf Then builder = New StringBuilder(lineSnapshot)
            End Select
            If code.Length > 0 Then
                builder.Insert(delta - argsDelta + stat.StartIndex, code)
                ' After the first method's header (symbIndex < 0), the global declaration is
                ' placed at that header's start, ahead of every method.
                If symbIndex < 0 Then
                    If insertAppTrace AndAlso Me.Kind = ProjectItemKind.Module Then
                        builder.Insert(delta - argsDelta + Me.Statements(statIndex).StartIndex, glbCode)
                        insertAppTrace = False
                    End If
                End If
                ' Attribute line lengths accumulate in argsDelta, which is subtracted from every
                ' later, earlier-positioned insertion.
                argsDelta += skipLines
            End If
        Next
        Me.FileText = builder.ToString
        Me.IsModified = True
    End Sub

    ''' <summary>
    ''' Checks private symbols, then public ones. Only a symbol of Sub kind counts as defined.
    ''' </summary>
    Public Function IsMethodDefined(methodName As String) As Boolean
        Dim symb As VBSymbol = Nothing
        Me.PrivateSymbols.TryGetValue(methodName, symb)
        If symb Is Nothing Then Me.PublicSymbols.TryGetValue(methodName, symb)
        Return symb IsNot Nothing AndAlso symb.Kind = SymbolKind.Sub
    End Function

    Public Function MustPreserveCompatibility() As Boolean
        Return Me.Project.MustPreserveCompatibility AndAlso Me.IsPublicClass
    End Function

    Public Sub ParseExpressions()
        Me.Solution.LogInfo(My.Resources.ParsingExpressions, Me.FileName)
        Dim parser As New ExpressionParser(Me)
        parser.Parse()
        Me.Solution.AdvanceProgress(Me, 2)
        ExtenderManager.Notify(OperationType.ProjectItemParseExpressionsCompleted, Me.Solution, Me.Project, Me, Nothing, Nothing, Nothing)
    End Sub

    Public Function ParsePragma(code As String, context As VBSymbol, generationStep As Boolean) As VBPragma
        ' Check if it is a real pragma
        Dim pragma As New VBPragma(code)
        If pragma.IsValid Then
            ' Apply rules
            Select Case pragma.SyntaxInfo.Behavior
                Case PragmaBehavior.DoNothing
                    Return pragma
                Case PragmaBehavior.AssociateAtParsing
                    If generationStep Then Return pragma
                Case PragmaBehavior.AssociateAtGeneration
                    If Not generationStep Then Return pragma
            End Select
            If Not IsAnyOf(pragma.Scope, "project:", String.Empty) Then
                ' Handle only those with explicit scope here; let the application handle implicit scopes
                If context.Kind <> SymbolKind.Type AndAlso context.Kind <> SymbolKind.Enum Then context = Nothing
                Dim scopeSymb As VBSymbol = FindSymbol(pragma.Scope, context)
                If scopeSymb Is Nothing Then
                    Solution.LogWarning(ParserMessageCategory.PragmaWarning, "Escopo desconhecido no pragma §0: §1", pragma.Scope, code)
                    Return Nothing
                ElseIf scopeSymb.Kind = SymbolKind.Parameter AndAlso pragma.SyntaxInfo.Behavior = PragmaBehavior.AssociateAtParsing Then
                    Return pragma
                End If
                ' Add to existing pragmas
                If Not pragma.SyntaxInfo.MultiAllowed AndAlso scopeSymb.Pragmas.Contains(pragma) Then
                    ' Duplicate
                    Solution.LogWarning(ParserMessageCategory.PragmaWarning, "Múltiplas ocorrências desse pragma são ignoradas: §0", code)
                    Return Nothing
                End If
                scopeSymb.Pragmas.Add(pragma)
            End If
        End If
        Return pragma
    End Function

    Public Sub ParseStatements()
        Me.Solution.LogInfo(My.Resources.ParsingStatements, Me.FileName)
        Dim parser As New FileParser(Me)
        parser.Parse()
        Me.Solution.AdvanceProgress(Me, 1)
        ExtenderManager.Notify(OperationType.ProjectItemParseStatementsCompleted, Me.Solution, Me.Project, Me, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the stack is empty, after an optional debug break.
    ''' </summary>
    Public Function PeekSymbol() As VBSymbol
        If _symbolStack.Count > 0 Then
            Return _symbolStack.Peek
        Else
            If ConditionalBreak(0) Then Stop
            Return Nothing
        End If
    End Function

    Public Function PopSymbol() As VBSymbol
        If _symbolStack.Count > 0 Then
            Return _symbolStack.Pop
        Else
            If ConditionalBreak(0) Then Stop
            Return Nothing
        End If
    End Function

    Private Function ProcessExcludeMethodBody(text As String) As String
        Dim val As Boolean = Me.Project.ExcludeMethodBody
        Dim mt As Match = Regex.Match(text, "(?<=^|\n)[ \t]*" & VBPragmas.GetPattern("setoption") & "\s+ExcludeMethodBody\s*(,\s*(?<value>.*?))?(\r\n|\n|$)", RegexOptions.IgnoreCase)
        If mt.Success Then val = Not IsAnyOf(mt.Groups("value").Value, "False")
        If Not val Then Return text
        ' Transform text: first, apply poor-man's parser
        Me.ExcludeMethodBody = True
        Me.Solution.HasExcludedMethodBody = True
        ' Line continuations are joined first, so each header fits the single-line pattern below.
        text = Regex.Replace(text, "[ \t]+_\s*(\r\n|\n)[ \t]*", " ")
        Dim builder As New StringBuilder
        Dim startExclude As Boolean = True
        Dim index As Integer = 0
        ' Headers and End lines must alternate. A header outside a body starts exclusion, and an
        ' End inside a body closes it with a marker line. Any other order appends a stop marker
        ' and leaves the rest of the text as is from the last processed match.
        For Each mt In Regex.Matches(text, "(?<=^|\n)[ \t]*(((Public|Private|Friend|Static)\s+)*(?<start>Sub|Function|Property)\b.+?|End\s+(?<end>Sub|Function|Property))(\r\n|\n|$)", RegexOptions.IgnoreCase)
            If startExclude AndAlso mt.Groups("start").Success Then
                builder.Append(text.Substring(index, mt.Index - index))
                builder.Append(mt.Value)
                index = mt.Index + mt.Length
                startExclude = False
            ElseIf Not startExclude AndAlso mt.Groups("end").Success Then
                builder.Append("' EXCLUIDO: ..." & vbCrLf)
                builder.Append(mt.Value)
                index = mt.Index + mt.Length
                startExclude = True
            Else
                ' Would need a better parser here
                builder.Append("' NÃO É POSSÍVEL EXCLUIR INSTRUÇÕES A PARTIR DESTE PONTO" & vbCrLf)
                Exit For
            End If
        Next mt
        builder.Append(text.Substring(index))
        Return If(index = 0 AndAlso builder.Length = 0, text, builder.ToString)
    End Function

    ''' <summary>
    ''' With clearIt, the stack is reset so symbol becomes the only context.
    ''' </summary>
    Public Sub PushSymbol(symbol As VBSymbol, Optional clearIt As Boolean = False)
        If clearIt Then _symbolStack.Clear()
        _symbolStack.Push(symbol)
    End Sub

    Friend Sub RegisterStaticVariable(symb As VBSymbol)
        If Not Me._localStaticVariables.ContainsKey(symb.Name) Then
            ' The first registration stores 1, and each repeat adds 1.
            Me._localStaticVariables.Add(symb.Name, 1)
        Else
            Me._localStaticVariables(symb.Name) += 1
        End If
    End Sub

    ''' <summary>
    ''' Undoes InsertTraceCode with one regex. It removes uncommented trace Dim lines with an
    ''' optional following blank line, AppTrace calls to ExitMethod, Init, Trace or Enabled that end
    ''' in ": " or CRLF, and the global declaration. For a call that follows code on the same line,
    ''' the spc group keeps its leading blanks. Through the FileText setter, any change marks the
    ''' item as modified.
    ''' </summary>
    Public Sub RemoveTraceCode()
        Dim pattern As String = OutputCode.FormatCode("(?<!('|REM\b)[ \t]*)([ \t]*Dim §0 As VB6MethodTrace.+?\r\n(\r\n)?)|(?<=\r\n)[ \t]*(§1\.(ExitMethod|Init|Trace|Enabled)\b.+?(: |\r\n))|(?<spc>[ \t]*)(§1\.(ExitMethod|Init|Trace|Enabled)\b.+?(: |\r\n))|(\bPublic §1 As New VB6AppTrace\r\n(\r\n)?)", TRACE_NAME, APPTRACE_NAME)
        Dim rgx As New Regex(pattern, RegexOptions.IgnoreCase)
        Me.FileText = rgx.Replace(Me.FileText, "${spc}")
    End Sub

    Public Function RendersAsPushButtonControl() As Boolean
        ' True only for user-control-style items whose DefaultCancel property is True.
        Return Me.RendersAsUserControl AndAlso Me.Component.GetPropertyValue(Of Boolean)("DefaultCancel", False)
    End Function

    Public Function RendersAsUserControl() As Boolean
        Return Me.Kind = ProjectItemKind.UserControl OrElse Me.Kind = ProjectItemKind.PropertyPage OrElse Me.Kind = ProjectItemKind.UserDocument
    End Function

    ''' <summary>
    ''' Sets the item's .NET base class. For an MDI form whose project starts with an MDI child
    ''' form, the MDI form becomes the startup object and the child is remembered. Each child
    ''' component then gets a .NET type: project user controls get the default user control type,
    ''' unknown types get a placeholder and are listed as unsupported, and known types ensure their
    ''' DLL is referenced.
    ''' </summary>
    Private Sub ResolveComponentTypes()
        Me.Component.NetType = TranslateHelpers.GetNetBaseClass(Me.Kind)
        If Me.Kind = ProjectItemKind.MDIForm Then
            Dim prjItem As VBProjectItem = Me.Project.GetProjectItemByName(Me.Project.StartupObject)
            If prjItem IsNot Nothing AndAlso prjItem IsNot Me AndAlso prjItem.Component.GetPropertyValue(Of Boolean)("MDIChild", False) Then
                Me.Project.StartupMdiChild = Me.Project.StartupObject
                Me.Project.StartupObject = Me.Name
            End If
        End If
        For Each comp As VBComponent In Me.Component.GetChildComponents(False)
            comp.NetType = ConvertTypeNameToNetType(comp.TypeName, Nothing, True)
            If comp.NetType Is Nothing Then
                Dim symb As VBSymbol = Me.FindTypeSymbol(comp.TypeName)
                If symb IsNot Nothing AndAlso symb.Kind = SymbolKind.UserControl Then
                    ' User control defined in project
                    comp.NetType = ExternalObjectsHelpers.DefaultUserControlType
                    comp.NetTypeName = comp.TypeName
                Else
                    If ConditionalBreak(0) Then Stop
                    comp.NetType = Types.VB6Placeholder
                    Me.UnsupportedControls.Add(comp.Symbol)
                End If
            Else
                Me.Project.EnsureDllIsReferenced(comp.NetType)
            End If
            If comp.Symbol.TypeSymbol Is Nothing Then
                comp.Symbol.TypeSymbol = Me.FindSymbol(comp.TypeName)
            End If

        Next comp
    End Sub

    ''' <summary>
    ''' Evaluates the type of each symbol kind that has one, recursing into child symbols when
    ''' recurse is set. Literals, enum items and properties left without a type that is not a
    ''' framework name trigger an optional debug break.
    ''' </summary>
    Private Sub ResolveSymbolType(symbol As VBSymbol, recurse As Boolean)
        Select Case symbol.Kind
            Case SymbolKind.ClassVar, SymbolKind.LocalVar, SymbolKind.Parameter, SymbolKind.Function, SymbolKind.TypeItem, SymbolKind.PropertyGet, SymbolKind.Const,
                 SymbolKind.Component
                symbol.EvalTypeSymbol(Me)
            Case SymbolKind.Literal, SymbolKind.EnumItem, SymbolKind.Property
                symbol.EvalTypeSymbol(Me)
                If symbol.TypeSymbol Is Nothing AndAlso Not ParseHelpers.IsFrameworkName(symbol.TypeName, False) Then If ConditionalBreak(0) Then Stop
        End Select
        If recurse AndAlso symbol.HasSymbols Then
            For Each subSymb As VBSymbol In symbol.Symbols
                ResolveSymbolType(subSymb, recurse)
            Next subSymb
        End If
    End Sub

    ''' <summary>
    ''' Resolves every symbol in the item, then designer components. Each implemented class or user
    ''' control gets MissingAs, which makes that class's own GeneratesInterface return True.
    ''' </summary>
    Public Sub ResolveSymbolTypes()
        ResolveSymbolType(Me.Symbol, True)
        If Me.HasDesigner Then ResolveComponentTypes()
        For Each itemName As String In Me.ImplementedInterfaces
            Dim itemType As VBSymbol = Me.FindSymbol(itemName)
            If itemType IsNot Nothing AndAlso (itemType.Kind = SymbolKind.Class OrElse itemType.Kind = SymbolKind.UserControl) Then
                itemType.SetModifiers(SymbolModifiers.MissingAs)
                Continue For
            End If
            If ConditionalBreak(0) Then Stop
        Next itemName
        ExtenderManager.Notify(OperationType.ProjectItemResolveSymbolTypesCompleted, Me.Solution, Me.Project, Me, Nothing, Nothing, Nothing)
    End Sub

    Public Sub SaveSourceFile()
        If Me.UsesPositionalPragmas Then Exit Sub
        ' Written with the system ANSI code page.
        File.WriteAllText(Me.FileName, Me.FileText, ParseHelpers.AnsiEncoding())
        Me.IsModified = False
    End Sub

    ''' <summary>
    ''' Treats the text before the first underscore as an enum in a native .NET reference and the
    ''' rest as its member. For example, "Color_Red" gives enum "Color" and member "Red". It returns
    ''' False for other references or names without an underscore.
    ''' </summary>
    Private Function TryGetEnumSymbolInNetAssembly(prjRef As VBProjectReference, name As String, ByRef symbol As VBSymbol) As Boolean
        If prjRef IsNot Nothing AndAlso prjRef.IsNativeNetAssembly AndAlso name.ContainsChar("_"c) Then
            Dim enumName As String = name.Split("_"c)(0)
            Dim enumSymb As VBSymbol = prjRef.TypeSymbols(enumName)
            If enumSymb IsNot Nothing AndAlso enumSymb.Kind = SymbolKind.Enum Then
                Dim itemName As String = name.Substring(enumName.Length + 1)
                If enumSymb.Symbols.TryGetValue(itemName, symbol) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Applied once per statement in order. Openers push their expected closing keyword, and a
    ''' statement equal to the top is popped. "loop while" and "loop until" are treated as "loop".
    ''' Method headers reset the stack and the procedure state. Exits and returns at depth 0 close
    ''' any open label.
    ''' </summary>
    Public Sub UpdateCodeBlockStack(statements As List(Of VBStatement), statIndex As Integer, parentSymbol As VBSymbol, parsing As Boolean)
        Dim stat As VBStatement = statements(statIndex)
        Dim keyword As String = stat.Keyword
        Select Case keyword
            Case "sub", "function", "property get", "property let", "property set"
                Me.CodeBlockStack.Clear()
                Dim procInfo As VBProcedure = Me.GetProcInfo(Me.PeekSymbol)
                procInfo.StatIndex = statIndex
                procInfo.ProjectItem = Me
                procInfo.OpenLabel = Nothing
                procInfo.InsideMethodBody = True
                Me.InsideSingleLineIf = False
            Case "if"
                Me.CodeBlockStack.Push("end if")
            Case "if§"
                ' Nested single-line Ifs share one "end if§" marker, so only one is pushed while
                ' it is on top.
                If Me.CodeBlockStack.Count = 0 OrElse Me.CodeBlockStack.Peek <> "end if§" Then
                    Me.CodeBlockStack.Push("end if§")
                End If
                Me.InsideSingleLineIf = True
            Case "select case"
                Me.CodeBlockStack.Push("end select")
            Case "for", "for each"
                Me.CodeBlockStack.Push("next")
            Case "do", "do while", "do until"
                Me.CodeBlockStack.Push("loop")
            Case "while"
                Me.CodeBlockStack.Push("wend")
            Case "loop while", "loop until"
                keyword = "loop"
            Case "exit sub", "exit function", "exit property", "end sub", "end function", "end property"
                Dim proc As VBProcedure = Me.GetProcInfo(parentSymbol)
                ' A label still open at an Exit or End cannot become a separate method.
                If proc.OpenLabel IsNot Nothing Then proc.OpenLabel.CanBeConvertedToMethod = False
                proc.OpenLabel = Nothing
                If Me.CodeBlockStack.Count = 0 Then proc.InsideMethodBody = False
            Case "return"
                '   Exit any possible open label at the first return statement
                If Me.CodeBlockStack.Count = 0 Then
                    Dim proc As VBProcedure = Me.GetProcInfo(parentSymbol)
                    proc.InsideMethodBody = False
                    If proc.OpenLabel IsNot Nothing Then
                        ' At a top-level Return during parsing, the open label builds its
                        ' parameter list from the statements before the Return.
                        If parsing Then proc.OpenLabel.CreateParameterList(statements, statIndex - 1, parentSymbol)
                        proc.OpenLabel = Nothing
                    End If
                End If
        End Select
        If Not stat.IsRemarkOrEmpty(False) Then
            ' Recomputed for every non-remark statement. It is True only at depth 0 right after
            ' GoTo, Return, an Exit or End.
            Me.CandidateForSeparateMethod = Me.CodeBlockStack.Count = 0 AndAlso IsAnyOf(keyword, "goto", "return", "exit sub", "exit function", "exit property", "end")
        End If
        If Me.CodeBlockStack.Count > 0 AndAlso Me.CodeBlockStack.Peek = keyword Then Me.CodeBlockStack.Pop()
        ' At the end of a physical line, everything opened inside a single-line If is popped up to
        ' and including its marker.
        If Me.InsideSingleLineIf AndAlso stat.Delimiter = vbCrLf Then
            ' At end of logical line, pops the single-line if
            Do While Me.CodeBlockStack.Count <> 0 AndAlso Me.CodeBlockStack.Pop <> "end if§"
            Loop
            Me.InsideSingleLineIf = False
        ElseIf keyword = "next" Then
            ' For I = a To b: ...: Next i, j, k have to count 1 only: the for has been already counted
            Dim count As Integer = stat.CodeText.Split(","c).Length
            For index = 2 To count
                Me.CodeBlockStack.Pop()
            Next index
        End If
    End Sub

    ''' <summary>
    ''' Excluded items write nothing. Otherwise the code file is written, and for designer items the
    ''' designer file, plus a .resx file only when resource text exists. File names come from
    ''' NetName.
    ''' </summary>
    Public Sub Write(outDir As String)
        If Not Me.MustBeExcluded Then
            Dim newFileName As String = ParseHelpers.CombinePath(outDir, Path.GetFileName(Me.NetFileName))
            Me.Solution.WriteTextFile(newFileName, Me.NetCodeText, Nothing)
            If Me.HasDesigner Then
                Dim designerFileName As String = ParseHelpers.CombinePath(outDir, Path.GetFileName(Me.NetDesignerFileName))
                Me.Solution.WriteTextFile(designerFileName, Me.NetDesignerText, Nothing)
                If Me.NetResourcesText.Length > 0 Then
                    ' Takes the net file name and replaces with the resource file extension
                    Dim resourceFileName As String = Path.ChangeExtension(newFileName, ".resx")
                    Me.Solution.WriteTextFile(resourceFileName, Me.NetResourcesText, Nothing)
                End If
            End If
        End If
    End Sub

    Public Property FileText As String
        Get
            Return Me._fileText
        End Get
        Set(value As String)
            ' Only a real change after the first assignment marks the item as modified. The
            ' constructor's first set never does.
            If Me._fileText IsNot Nothing AndAlso Me._fileText <> value Then Me.IsModified = True
            Me._fileText = value
        End Set
    End Property

    Public ReadOnly Property FullName() As String
        Get
            Return Me.Project.Name & "." & Me.Name
        End Get
    End Property

    Public ReadOnly Property HasDesigner As Boolean
        Get
            Return Me.IsForm OrElse Me.RendersAsUserControl
        End Get
    End Property

    Public ReadOnly Property IsForm As Boolean
        Get
            Return Me.Kind = ProjectItemKind.Form OrElse Me.Kind = ProjectItemKind.MDIForm
        End Get
    End Property

    Public Property IsModified As Boolean
        Get
            Return Me._IsModified
        End Get
        Set(value As Boolean)
            Me._IsModified = value
        End Set
    End Property

    Public ReadOnly Property IsMtsClass As Boolean
        Get
            Return Me.MtsTransactionMode <> TransactionOption.NotSupported
        End Get
    End Property

    Public ReadOnly Property IsPublicClass As Boolean
        Get
            Return Me.Project.Kind <> ProjectKind.Exe AndAlso Me.Symbol.Scope = SymbolScope.Public
        End Get
    End Property

    Public ReadOnly Property MustBeExcluded As Boolean
        Get
            ' An item whose Symbol is not yet set is never excluded.
            Return Me.Symbol IsNot Nothing AndAlso Me.Symbol.GetBooleanPragma("excludecurrentfile", False)
        End Get
    End Property

    Public Property NetCodeText As String = String.Empty

    Public ReadOnly Property NetDesignerFileName() As String
        Get
            Return Me.NetName & ".Designer.vb"
        End Get
    End Property

    Public Property NetDesignerText As String = String.Empty

    Public ReadOnly Property NetFileName() As String
        Get
            Return Me.NetName & ".vb"
        End Get
    End Property

    Public ReadOnly Property NetName() As String
        Get
            Return Me.Symbol.GetTextPragma("setname", Me.Name)
        End Get
    End Property

    Public ReadOnly Property NetResourcesFileName() As String
        Get
            Return Me.NetName & ".resx"
        End Get
    End Property

    Public Property NetResourcesText As String = String.Empty

End Class
