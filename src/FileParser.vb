Imports System.Text.RegularExpressions
Imports VBLibrary

''' <summary>
''' Reads the text of one project item. The header (VERSION, Object, the designer Begin...End
''' block or the class BEGIN...END block, Attribute lines) becomes the component tree and the
''' Attributes; the code after it becomes SourceCode, cut into VBStatements, and every declaration
''' becomes a VBSymbol under the item's symbol. Attribute lines are taken out of SourceCode, so
''' statement offsets are relative to SourceCode, not to FileText.
''' </summary>
Public Class FileParser

    ''' <summary>
    ''' "Begin VB.CommandButton cmdOK" gives type "VB.CommandButton" and name "cmdOK".
    ''' </summary>
    Private Shared ReadOnly s_reBegin As New Regex("^Begin\s+(?<type>\S+)\s+(?<name>\S+)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly s_reProperty As New Regex("^(?<name>[^=\s]+)\s*=\s*(?<value>.*)$")
    ''' <summary>
    ''' A reference into the binary file, "Form1.frx":01A0; a leading $ marks a long string.
    ''' </summary>
    Private Shared ReadOnly s_reBinaryRef As New Regex("^(?<long>\$)?""[^""]*"":(?<offset>[0-9A-Fa-f]+)")
    Private Shared ReadOnly s_reQuoted As New Regex("^""(?<text>([^""]|"""")*)""")
    Private Shared ReadOnly s_reAttribute As New Regex("^Attribute\s+(?<name>[^\s=]+)\s*=\s*(?<value>[^\r\n]*)\r\n", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
    Private Const NamePattern As String = "(?<name>\[[^\]]+\]|[\p{L}_][\p{L}\d_]*[%&!#@$]?)"
    ''' <summary>
    ''' [WithEvents] name[(bounds)] [As [New] type [* size]] [= value]: variables, type items,
    ''' ReDim targets and constants.
    ''' </summary>
    Private Shared ReadOnly s_reDeclarator As New Regex("^(?<withevents>WithEvents\s+)?" & NamePattern & "\s*(\((?<bounds>.*)\))?\s*(\bAs\s+(?<new>New\s+)?(?<type>[\p{L}_][\p{L}\d_.]*)(\s*\*\s*(?<size>[\p{L}\d_]+))?)?\s*(=\s*(?<value>.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private Shared ReadOnly s_reParameter As New Regex("^(?<optional>Optional\s+)?((?<byval>ByVal)\s+|(?<byref>ByRef)\s+)?(?<paramarray>ParamArray\s+)?" & NamePattern & "\s*(?<array>\(\s*\))?\s*(\bAs\s+(?<type>[\p{L}_][\p{L}\d_.]*))?\s*(=\s*(?<value>.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private Shared ReadOnly s_reMethodName As New Regex("^" & NamePattern & "\s*(\bLib\s+""(?<lib>[^""]*)""\s*)?(\bAlias\s+""(?<alias>[^""]*)""\s*)?", RegexOptions.IgnoreCase)
    Private Shared ReadOnly s_reReturnType As New Regex("^\s*As\s+(?<type>[\p{L}_][\p{L}\d_.]*)\s*(?<array>\(\s*\))?", RegexOptions.IgnoreCase)

    Private ReadOnly _item As VBProjectItem
    Private ReadOnly _project As VBProject
    ''' <summary>
    ''' One entry per open #If block. A statement is active only while every entry is True.
    ''' </summary>
    Private ReadOnly _ifStack As New Stack(Of IfState)
    Private _parseMode As MigrationMode = MigrationMode.On
    Private _removeNext As Boolean

    Public Sub New(item As VBProjectItem)
        _item = item
        _project = item.Project
    End Sub

    Public Sub Parse()
        Dim text As String = _item.FileText
        Dim codeStart As Integer = ParseHeader(text)
        ' Attribute lines inside the code (member attributes) are stored and cut out.
        _item.SourceCode = s_reAttribute.Replace(text.Substring(codeStart), AddressOf ReadAttribute_CBK)
        CreateItemSymbol()
        For Each comp As VBComponent In _item.Component.GetChildComponents(False)
            CreateComponentSymbol(comp)
        Next
        ' Without Def statements every name without a type character is a Variant.
        For index As Integer = 0 To _item.ImplicitTypes.Length - 1
            _item.ImplicitTypes(index) = "Variant"
        Next
        AddProjectCompilerConstants()

        _item.PushSymbol(_item.Symbol, True)
        Dim lengths As Integer() = Nothing
        Dim starts As Integer() = ParseHelpers.GetStatementInfo(_item.SourceCode, lengths)
        ' Remarks, blank lines and Option/Def statements that open the code go before the class
        ' header.
        Dim beforeHeader As Boolean = True
        For index As Integer = 0 To starts.Length - 1
            Dim stat As New VBStatement(_item, starts(index), lengths(index))
            Try
                ParseStatement(stat)
            Catch ex As UserCanceledException
                Throw
            Catch ex As Exception
                _item.Solution.LogException(ParserMessageCategory.ParsingError, "§0 (linha §1): §2", _item.FileName, stat.Line, ex.Message)
            End Try
            beforeHeader = beforeHeader AndAlso IsAnyOf(stat.Keyword, String.Empty, "rem", "excluded§")
            If beforeHeader Then
                _item.BeforeStatements.Add(stat)
            Else
                _item.Statements.Add(stat)
            End If
            ParseHelpers.CheckEscapeKeyIsPressed(index)
        Next
        _item.PopSymbol()
        ApplyMemberAttributes()
        SyncLock _item.Solution.Locker
            _item.RenderMode = _item.Symbol.GetEnumPragma("classrendermode", _item.RenderMode)
        End SyncLock
    End Sub

#Region "Header"

    ''' <summary>
    ''' Reads the header lines and returns the offset where the code starts. Menus at the top
    ''' level of a form are moved under one main menu component, which the form generator
    ''' expects.
    ''' </summary>
    Private Function ParseHeader(text As String) As Integer
        Dim components As New Stack(Of VBComponent)
        Dim groupPrefixes As New Stack(Of String)
        Dim groupPrefix As String = String.Empty
        Dim mainMenu As VBComponent = Nothing
        Dim classBlock As Boolean = False
        Dim pos As Integer = 0
        Do While pos < text.Length
            Dim lineEnd As Integer = text.IndexOf(vbCrLf, pos, StringComparison.Ordinal)
            If lineEnd < 0 Then lineEnd = text.Length
            Dim line As String = text.Substring(pos, lineEnd - pos).Trim()
            Dim beginMatch As Match = s_reBegin.Match(line)
            If components.Count > 0 Then
                ' Inside the designer block
                If line.StartsWith("BeginProperty ", StringComparison.OrdinalIgnoreCase) Then
                    groupPrefixes.Push(groupPrefix)
                    groupPrefix &= line.Split(" "c)(1) & "."
                ElseIf EqualStrings(line, "EndProperty") Then
                    groupPrefix = groupPrefixes.Pop()
                ElseIf beginMatch.Success Then
                    Dim parentComp As VBComponent = components.Peek()
                    Dim comp As New VBComponent(beginMatch.Groups("name").Value, beginMatch.Groups("type").Value)
                    If EqualStrings(comp.TypeName, "VB.Menu") AndAlso parentComp Is _item.Component Then
                        If mainMenu Is Nothing Then
                            mainMenu = New VBComponent("MainMenu1", "VB.MainMenu") With {.Container = parentComp}
                            parentComp.Components.Add(mainMenu)
                        End If
                        parentComp = mainMenu
                    End If
                    comp.Container = parentComp
                    parentComp.Components.Add(comp)
                    components.Push(comp)
                ElseIf EqualStrings(line, "End") Then
                    components.Pop()
                Else
                    Dim propMatch As Match = s_reProperty.Match(line)
                    If propMatch.Success Then components.Peek().SetProperty(groupPrefix & propMatch.Groups("name").Value, ParsePropertyValue(propMatch.Groups("value").Value))
                End If
            ElseIf classBlock Then
                ' The BEGIN...END block of a class: MultiUse, Persistable, DataSourceBehavior...
                If EqualStrings(line, "END") Then
                    classBlock = False
                Else
                    Dim propMatch As Match = s_reProperty.Match(line)
                    If propMatch.Success Then
                        Dim propName As String = propMatch.Groups("name").Value
                        Dim propValue As String = ParsePropertyValue(propMatch.Groups("value").Value)
                        _item.Component.SetProperty(propName, propValue)
                        _item.Attributes(propName) = propValue
                        If EqualStrings(propName, "MTSTransactionMode") Then SetTransactionMode(propValue)
                    End If
                End If
            ElseIf beginMatch.Success Then
                _item.Component.Name = beginMatch.Groups("name").Value
                _item.Component.TypeName = beginMatch.Groups("type").Value
                components.Push(_item.Component)
            ElseIf EqualStrings(line, "BEGIN") Then
                classBlock = True
            ElseIf line.StartsWith("Attribute ", StringComparison.OrdinalIgnoreCase) Then
                s_reAttribute.Replace(line & vbCrLf, AddressOf ReadAttribute_CBK)
            ElseIf Not (line.StartsWith("VERSION ", StringComparison.OrdinalIgnoreCase) OrElse Regex.IsMatch(line, "^Object\s*=", RegexOptions.IgnoreCase)) Then
                Exit Do
            End If
            pos = lineEnd + 2
        Loop
        Return Math.Min(pos, text.Length)
    End Function

    ''' <summary>
    ''' "Caption = ""OK""" gives OK. A reference into the binary file gives a marker character
    ''' followed by the hex offset, as ResourceUtils.ReplaceBinaryProperty reads it: ChrW(8) for
    ''' $"x.frx":00A0 (long string), ChrW(9) for "x.frx":00A0. Other values lose their trailing
    ''' remark, so "-1  'True" gives -1.
    ''' </summary>
    Private Function ParsePropertyValue(value As String) As String
        Dim m As Match = s_reBinaryRef.Match(value)
        If m.Success Then Return If(m.Groups("long").Success, ChrW(8), ChrW(9)) & m.Groups("offset").Value
        m = s_reQuoted.Match(value)
        If m.Success Then Return m.Groups("text").Value.Replace("""""", """")
        Return Regex.Replace(value, "\s*'.*$", String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Attribute X.VB_UserMemId = 0 is stored under "X.VB_UserMemId" with value "0"; a quoted
    ''' value loses its quotes. The match is replaced with nothing.
    ''' </summary>
    Private Function ReadAttribute_CBK(m As Match) As String
        Dim value As String = m.Groups("value").Value.Trim()
        Dim quoted As Match = Regex.Match(value, "^""(?<text>([^""]|"""")*)""$")
        If quoted.Success Then value = quoted.Groups("text").Value.Replace("""""", """")
        _item.Attributes(m.Groups("name").Value) = value
        Return String.Empty
    End Function

    ''' <summary>
    ''' VB6 MTSTransactionMode: 0 NotAnMTSObject, 1 NoTransactions, 2 RequiresTransaction,
    ''' 3 UsesTransaction, 4 RequiresNewTransaction.
    ''' </summary>
    Private Sub SetTransactionMode(value As String)
        Select Case value
            Case "1" : _item.MtsTransactionMode = EnterpriseServices.TransactionOption.Disabled
            Case "2" : _item.MtsTransactionMode = EnterpriseServices.TransactionOption.Required
            Case "3" : _item.MtsTransactionMode = EnterpriseServices.TransactionOption.Supported
            Case "4" : _item.MtsTransactionMode = EnterpriseServices.TransactionOption.RequiresNew
        End Select
    End Sub

    ''' <summary>
    ''' The item's symbol is a child of the project's symbol and is listed among the project's
    ''' public types; forms and data environments also get their default instance. Items are
    ''' parsed in parallel, so project-wide lists are changed under the solution's lock.
    ''' </summary>
    Private Sub CreateItemSymbol()
        Dim vbName As String = _item.GetAttributeValue("VB_Name", Nothing)
        If vbName IsNot Nothing Then
            _item.Name = vbName
        ElseIf String.IsNullOrEmpty(_item.Name) Then
            _item.Name = If(String.IsNullOrEmpty(_item.CandidateName), IO.Path.GetFileNameWithoutExtension(_item.FileName), _item.CandidateName)
        End If
        Dim kind As SymbolKind
        Select Case _item.Kind
            Case ProjectItemKind.Module : kind = SymbolKind.Module
            Case ProjectItemKind.Form, ProjectItemKind.MDIForm : kind = SymbolKind.Form
            Case ProjectItemKind.UserControl : kind = SymbolKind.UserControl
            Case ProjectItemKind.PropertyPage : kind = SymbolKind.PropertyPage
            Case ProjectItemKind.UserDocument : kind = SymbolKind.UserDocument
            Case ProjectItemKind.DataEnvironment : kind = SymbolKind.DataEnvironment
            Case Else : kind = SymbolKind.Class
        End Select
        Dim scope As SymbolScope = If(EqualStrings(_item.GetAttributeValue("VB_Exposed", "False"), "True"), SymbolScope.Public, SymbolScope.Friend)
        SyncLock _item.Solution.Locker
            _item.Symbol = New VBSymbol(_item.Name, Nothing, _project.Symbol, kind, scope)
            _item.Symbol.Value = _item
            _project.PublicTypes.Add(_item.Symbol)
            If kind = SymbolKind.Form OrElse kind = SymbolKind.DataEnvironment Then
                Dim instance As New VBSymbol(_item.Name, Nothing, _project.Symbol, SymbolKind.ClassVar, SymbolScope.Public, SymbolModifiers.DefaultInstance) With {.TypeName = _item.Name, .TypeSymbol = _item.Symbol}
                If kind = SymbolKind.Form Then
                    _project.FormInstances.Add(instance)
                Else
                    _project.DataEnvironmentInstances(_item.Name) = instance
                End If
            End If
        End SyncLock
        If EqualStrings(_item.GetAttributeValue("VB_GlobalNameSpace", "False"), "True") Then _item.Symbol.SetModifiers(SymbolModifiers.GlobalClass)
        _item.Component.Symbol = _item.Symbol
        ' Form_Load and the like are handled through the item's own symbol.
        If kind <> SymbolKind.Module AndAlso kind <> SymbolKind.Class Then _item.WithEventsSymbols(_item.Kind.ToString()) = _item.Symbol
        ' Me is a private member typed with the item itself.
        If kind <> SymbolKind.Module Then RegisterMember(New VBSymbol("Me", Nothing, _item.Symbol, SymbolKind.ClassVar, SymbolScope.Private) With {.TypeName = _item.Name, .TypeSymbol = _item.Symbol})
        ' A form, user control... has the members of its VB6 base type (VB.Form is VB6Form), read
        ' from the .NET class; the code's own declarations come later and shadow them.
        Dim baseType As Type = TranslateHelpers.GetNetBaseClass(_item.Kind)
        If baseType Is Nothing Then Return
        Dim first As Integer = _item.Symbol.Symbols.Count
        _item.Symbol.CreateChildSymbols(baseType)
        For index As Integer = first To _item.Symbol.Symbols.Count - 1
            RegisterMember(_item.Symbol.Symbols(index))
        Next
        ' UserControl (UserDocument, PropertyPage) in the code names the base class.
        If _item.RendersAsUserControl Then RegisterMember(New VBSymbol(_item.Kind.ToString(), Nothing, _item.Symbol, SymbolKind.ClassVar, SymbolScope.Private) With {.TypeName = _item.Component.TypeName, .NetType = baseType})
    End Sub

    ''' <summary>
    ''' A control gets a Component symbol typed with its VB6 type name. The elements of a control
    ''' array (controls with an Index) share one symbol marked Array and are listed in
    ''' ControlArrays; other controls are event sources, except the main menu made for the
    ''' menus.
    ''' </summary>
    Private Sub CreateComponentSymbol(comp As VBComponent)
        Dim scope As SymbolScope = If(_item.IsForm, SymbolScope.Public, SymbolScope.Private)
        If comp.Index < 0 Then
            comp.Symbol = New VBSymbol(comp.Name, Nothing, _item.Symbol, SymbolKind.Component, scope) With {.TypeName = comp.TypeName}
            If comp.TypeName = "VB.MainMenu" Then Return
            RegisterMember(comp.Symbol)
            _item.WithEventsSymbols(comp.Name) = comp.Symbol
        Else
            Dim list As List(Of VBComponent) = Nothing
            If Not _item.ControlArrays.TryGetValue(comp.Name, list) Then
                list = New List(Of VBComponent)
                _item.ControlArrays.Add(comp.Name, list)
                comp.Symbol = New VBSymbol(comp.Name, Nothing, _item.Symbol, SymbolKind.Component, scope, SymbolModifiers.Array) With {.TypeName = comp.TypeName}
                RegisterMember(comp.Symbol)
            Else
                comp.Symbol = list(0).Symbol
            End If
            list.Add(comp)
        End If
    End Sub

    ''' <summary>
    ''' The project's conditional compilation arguments (CondComp = "A = 1 : B = 0") and Win32,
    ''' which VB6 defines, are known to every #If of the item.
    ''' </summary>
    Private Sub AddProjectCompilerConstants()
        Dim constants As String = _project.GetProperty("CondComp", String.Empty).Trim(""""c)
        For Each definition As String In (constants & ":Win32 = -1").Split(":"c)
            Dim parts As String() = definition.Split("="c)
            If parts.Length = 2 AndAlso parts(0).Trim().Length > 0 AndAlso Not _item.CompilerConstants.ContainsKey(parts(0).Trim()) Then
                _item.CompilerConstants.Add(New VBSymbol(parts(0).Trim(), SymbolKind.CompilerConst, parts(1).Trim()))
            End If
        Next
    End Sub

#End Region

#Region "Statements"

    Private Sub ParseStatement(stat As VBStatement)
        Dim keyword As String = stat.Keyword
        If keyword.StartsWithChar("#"c) AndAlso keyword <> "#const" Then
            ParseDirective(stat)
            Return
        End If
        If Not IsActive() Then
            ' Code of a #If branch that is not compiled
            stat.Keyword = "ignored§"
            Return
        End If
        If Not stat.IsRemarkOrEmpty(False) Then
            ' ParseMode Off or Remarks, or a Remove pragma just before, takes the statement out.
            If _parseMode <> MigrationMode.On OrElse _removeNext Then
                stat.Keyword = If(_parseMode = MigrationMode.Remarks AndAlso Not _removeNext, "remarked§", "excluded§")
                _removeNext = False
                Return
            End If
        End If
        Dim current As VBSymbol = _item.PeekSymbol()
        Select Case keyword
            Case "#const"
                Dim m As Match = Regex.Match(stat.ArgumentText, "^\s*(?<name>\S+)\s*=\s*(?<value>.+?)\s*$")
                Dim constSymbol As New VBSymbol(m.Groups("name").Value, stat, Nothing, SymbolKind.CompilerConst) With {.Value = m.Groups("value").Value}
                _item.CompilerConstants.Add(constSymbol)
            Case "option explicit"
                _item.OptionExplicit = True
                stat.Keyword = "excluded§"
            Case "option compare"
                _item.OptionCompare = stat.CodeTextSingleLine
                stat.Keyword = "excluded§"
            Case "option base"
                _item.OptionBase = stat.ArgumentText.Trim()
                stat.Keyword = "excluded§"
            Case "option private"
                stat.Keyword = "excluded§"
            Case "defbool", "defbyte", "defint", "deflng", "defcur", "defsng", "defdbl", "defdate", "defstr", "defobj", "defvar"
                SetImplicitTypes(keyword, stat.ArgumentText)
                stat.Keyword = "excluded§"
            Case "pragma§"
                ' ParseMode and Remove act on the statements that follow. A pragma without a
                ' scope belongs to the current symbol (the item, or the method it is written
                ' in); one with a symbol scope is resolved by ParsePragma when expressions are
                ' parsed, after every symbol exists.
                Dim pragma As New VBPragma(stat.CodeText)
                If pragma.IsValid AndAlso pragma.Name = "parsemode" Then
                    _parseMode = ParseEnum(Of MigrationMode)(pragma.Arguments(0))
                ElseIf pragma.IsValid AndAlso pragma.Name = "remove" Then
                    _removeNext = True
                ElseIf pragma.IsValid AndAlso pragma.Scope.Length = 0 Then
                    current.Pragmas.Add(pragma)
                ElseIf pragma.IsValid AndAlso pragma.Scope = VBPragmas.ProjectScope Then
                    SyncLock _item.Solution.Locker
                        _project.Symbol.Pragmas.Add(pragma)
                    End SyncLock
                End If
            Case "public", "private", "dim", "static"
                For Each declarator As String In SplitList(stat.ArgumentText)
                    Dim symb As VBSymbol = CreateVariable(declarator, stat, current, stat.Modifiers)
                    If Not current.IsCodeBlock Then RegisterMember(symb)
                Next
            Case "const", "const§"
                For Each declarator As String In SplitList(stat.ArgumentText)
                    Dim m As Match = s_reDeclarator.Match(declarator.Trim())
                    Dim symb As New VBSymbol(m.Groups("name").Value, stat, current, SymbolKind.Const, stat.Scope)
                    If m.Groups("type").Success Then symb.TypeName = m.Groups("type").Value
                    symb.Value = m.Groups("value").Value.Trim()
                    MarkMissingAs(symb, m)
                    If Not current.IsCodeBlock Then RegisterMember(symb)
                Next
            Case "enum", "type"
                Dim kind As SymbolKind = If(keyword = "enum", SymbolKind.Enum, SymbolKind.Type)
                Dim symb As New VBSymbol(stat.ArgumentText.Trim(), stat, _item.Symbol, kind, stat.Scope)
                If symb.Scope = SymbolScope.Private Then
                    _item.PrivateTypes.Add(symb)
                Else
                    SyncLock _item.Solution.Locker
                        _project.PublicTypes.Add(symb)
                    End SyncLock
                End If
                If kind = SymbolKind.Enum Then RegisterMember(symb)
                _item.PushSymbol(symb)
            Case "enumitem§"
                Dim m As Match = Regex.Match(stat.CodeTextSingleLine, "^" & NamePattern & "\s*(=\s*(?<value>.+))?$", RegexOptions.Singleline)
                Dim symb As New VBSymbol(m.Groups("name").Value, stat, current, SymbolKind.EnumItem, current.Scope) With {.TypeName = "Long"}
                symb.Value = m.Groups("value").Value.Trim()
                If current.Scope = SymbolScope.Private Then
                    _item.PrivateSymbols.Add(symb)
                Else
                    SyncLock _item.Solution.Locker
                        _project.PublicEnumItems.Add(symb)
                    End SyncLock
                End If
            Case "typeitem§"
                CreateVariable(stat.CodeTextSingleLine, stat, current, SymbolModifiers.None)
            Case "end enum", "end type", "end sub", "end function", "end property"
                _item.PopSymbol()
            Case "declare sub", "declare function"
                Dim symb As VBSymbol = CreateMethod(stat, If(keyword = "declare sub", SymbolKind.Sub, SymbolKind.Function), SymbolModifiers.Declare, _item.Symbol)
                RegisterMember(symb)
                SyncLock _item.Solution.Locker
                    _project.DeclareSymbols.Add(symb)
                End SyncLock
            Case "event"
                _item.EventSymbols.Add(CreateMethod(stat, SymbolKind.Event, SymbolModifiers.None, _item.Symbol))
            Case "implements"
                Dim interfaceName As String = stat.ArgumentText.Trim()
                _item.ImplementedInterfaces.Add(interfaceName)
                Dim shortName As String = interfaceName.Substring(interfaceName.LastIndexOf("."c) + 1)
                If IsAnyOf(shortName, "ObjectControl", "IObjectConstruct") Then _item.ImplementedWellKnownInterfaces(shortName) = interfaceName
            Case "sub", "function"
                Dim symb As VBSymbol = CreateMethod(stat, If(keyword = "sub", SymbolKind.Sub, SymbolKind.Function), stat.Modifiers, _item.Symbol)
                RegisterMember(symb)
                If keyword = "sub" AndAlso EqualStrings(symb.Name, _item.Kind.ToString() & "_Terminate") Then _item.SubTerminateName = symb.Name
                ' A Sub Main of a standard module is the project's own; no empty one is added.
                If keyword = "sub" AndAlso _item.Kind = ProjectItemKind.Module AndAlso EqualStrings(symb.Name, "Main") Then _project.SubMainModule = _item.Name
                _item.PushSymbol(symb)
            Case "property get", "property let", "property set"
                Dim kind As SymbolKind = If(keyword = "property get", SymbolKind.PropertyGet, If(keyword = "property let", SymbolKind.PropertyLet, SymbolKind.PropertySet))
                Dim symb As VBSymbol = CreateMethod(stat, kind, stat.Modifiers, Nothing)
                AddPropertyAccessor(stat, symb)
                _item.PushSymbol(symb)
            Case "redim", "redim preserve"
                ' ReDim of a name declared nowhere declares a local dynamic array.
                For Each declarator As String In SplitList(stat.ArgumentText)
                    Dim m As Match = s_reDeclarator.Match(declarator.Trim())
                    Dim existing As VBSymbol = Nothing
                    If m.Success AndAlso Not current.Symbols.TryGetValue(m.Groups("name").Value, existing) AndAlso
                            Not _item.PrivateSymbols.TryGetValue(m.Groups("name").Value, existing) AndAlso
                            Not _item.PublicSymbols.TryGetValue(m.Groups("name").Value, existing) Then
                        CreateVariable(declarator, Nothing, current, SymbolModifiers.ImplicitlyDeclared)
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Keeps the #If stack: a block nested in code that is not compiled starts Complete, so
    ''' none of its branches is taken.
    ''' </summary>
    Private Sub ParseDirective(stat As VBStatement)
        Select Case stat.Keyword
            Case "#if"
                If IsActive() Then
                    _ifStack.Push(If(EvaluateCondition(stat), IfState.True, IfState.False))
                Else
                    _ifStack.Push(IfState.Complete)
                End If
            Case "#elseif"
                Dim state As IfState = _ifStack.Pop()
                If state = IfState.True Then
                    state = IfState.Complete
                ElseIf state = IfState.False AndAlso EvaluateCondition(stat) Then
                    state = IfState.True
                End If
                _ifStack.Push(state)
            Case "#else"
                _ifStack.Push(If(_ifStack.Pop() = IfState.False, IfState.True, IfState.Complete))
            Case "#end if"
                _ifStack.Pop()
        End Select
    End Sub

    Private Function EvaluateCondition(stat As VBStatement) As Boolean
        Return CBool(VBArgument.Evaluate(stat.ArgumentText, _item, ArgumentKind.CompilerDirective))
    End Function

    Private Function IsActive() As Boolean
        For Each state As IfState In _ifStack
            If state <> IfState.True Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' "DefInt A-C, X" sets the implicit type of the names starting with A, B, C and X.
    ''' </summary>
    Private Sub SetImplicitTypes(keyword As String, ranges As String)
        Dim typeName As String
        Select Case keyword
            Case "defbool" : typeName = "Boolean"
            Case "defbyte" : typeName = "Byte"
            Case "defint" : typeName = "Integer"
            Case "deflng" : typeName = "Long"
            Case "defcur" : typeName = "Currency"
            Case "defsng" : typeName = "Single"
            Case "defdbl" : typeName = "Double"
            Case "defdate" : typeName = "Date"
            Case "defstr" : typeName = "String"
            Case "defobj" : typeName = "Object"
            Case Else : typeName = "Variant"
        End Select
        For Each m As Match In Regex.Matches(ranges.ToUpper(), "(?<first>[A-Z])(\s*-\s*(?<last>[A-Z]))?")
            Dim last As Char = If(m.Groups("last").Success, m.Groups("last").Value(0), m.Groups("first").Value(0))
            For letter As Integer = AscW(m.Groups("first").Value(0)) To AscW(last)
                _item.ImplicitTypes(letter - AscW("A"c)) = typeName
            Next
        Next
    End Sub

    ''' <summary>
    ''' Creates a variable, a type item or a ReDim'd local from one declarator. Bounds go into
    ''' Value as lower/upper pairs of text, the lower one defaulting to Option Base; "()" gives an
    ''' empty array, which means a dynamic array of unknown rank.
    ''' </summary>
    Private Function CreateVariable(declarator As String, stat As VBStatement, parent As VBSymbol, modifiers As SymbolModifiers) As VBSymbol
        Dim m As Match = s_reDeclarator.Match(declarator.Trim())
        Dim kind As SymbolKind = SymbolKind.LocalVar
        Dim scope As SymbolScope = SymbolScope.None
        If parent.Kind = SymbolKind.Type Then
            kind = SymbolKind.TypeItem
        ElseIf Not parent.IsCodeBlock Then
            kind = SymbolKind.ClassVar
            scope = If(stat.Scope = SymbolScope.None, SymbolScope.Private, stat.Scope)
        End If
        If m.Groups("withevents").Success Then modifiers = modifiers Or SymbolModifiers.WithEvents
        If m.Groups("new").Success Then modifiers = modifiers Or SymbolModifiers.AsNew
        If m.Groups("bounds").Success Then modifiers = modifiers Or SymbolModifiers.Array
        Dim symb As New VBSymbol(m.Groups("name").Value, stat, parent, kind, scope, modifiers, _item.ImplicitTypes)
        If m.Groups("type").Success Then
            symb.TypeName = m.Groups("type").Value
            If m.Groups("size").Success Then symb.TypeName &= "*" & m.Groups("size").Value
        End If
        MarkMissingAs(symb, m)
        If m.Groups("bounds").Success Then
            Dim bounds As New List(Of String)
            For Each dimension As String In SplitList(m.Groups("bounds").Value)
                Dim range As Match = Regex.Match(dimension, "^\s*(?<lower>.+?)\s+To\s+(?<upper>.+?)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If range.Success Then
                    bounds.Add(range.Groups("lower").Value)
                    bounds.Add(range.Groups("upper").Value)
                ElseIf dimension.Trim().Length > 0 Then
                    bounds.Add(_item.OptionBase)
                    bounds.Add(dimension.Trim())
                End If
            Next
            symb.Value = bounds.ToArray()
        End If
        If symb.TestModifiers(SymbolModifiers.WithEvents) Then _item.WithEventsSymbols(symb.Name) = symb
        Return symb
    End Function

    ''' <summary>
    ''' Creates a Sub, Function, property accessor, Declare or Event with its parameters, which
    ''' are its first children. A Declare keeps "library#alias" in Value. A Function or Property
    ''' Get also gets its return variable, a local with the method's name. A property accessor is
    ''' created without parent; AddPropertyAccessor puts it under its Property symbol.
    ''' </summary>
    Private Function CreateMethod(stat As VBStatement, kind As SymbolKind, modifiers As SymbolModifiers, parent As VBSymbol) As VBSymbol
        Dim text As String = stat.ArgumentText.Trim()
        Dim m As Match = s_reMethodName.Match(text)
        Dim symb As New VBSymbol(m.Groups("name").Value, stat, parent, kind, stat.Scope, modifiers, _item.ImplicitTypes)
        If symb.IsDeclare Then symb.Value = m.Groups("lib").Value & "#" & m.Groups("alias").Value
        Dim rest As String = text.Substring(m.Length).TrimStart()
        If rest.StartsWithChar("("c) Then
            Dim closeIndex As Integer = FindClosingParenthesis(rest)
            For Each paramText As String In SplitList(rest.Substring(1, closeIndex - 1))
                If paramText.Trim().Length > 0 Then CreateParameter(paramText.Trim(), stat, symb)
            Next
            rest = rest.Substring(closeIndex + 1)
        End If
        Dim returnMatch As Match = s_reReturnType.Match(rest)
        If returnMatch.Success Then
            symb.TypeName = returnMatch.Groups("type").Value
            If returnMatch.Groups("array").Success Then symb.SetModifiers(SymbolModifiers.Array)
        ElseIf kind = SymbolKind.Function OrElse kind = SymbolKind.PropertyGet Then
            MarkMissingAs(symb, m)
        End If
        If (kind = SymbolKind.Function OrElse kind = SymbolKind.PropertyGet) AndAlso Not symb.IsDeclare Then
            Dim returnModifiers As SymbolModifiers = SymbolModifiers.ReturnVariable Or (symb.Modifiers And SymbolModifiers.Array)
            Dim returnSymb As New VBSymbol(symb.Name, Nothing, symb, SymbolKind.LocalVar, SymbolScope.None, returnModifiers)
            returnSymb.TypeName = symb.TypeName
        End If
        Return symb
    End Function

    Private Sub CreateParameter(text As String, stat As VBStatement, parent As VBSymbol)
        Dim m As Match = s_reParameter.Match(text)
        Dim modifiers As SymbolModifiers = SymbolModifiers.None
        If m.Groups("optional").Success Then modifiers = modifiers Or SymbolModifiers.Optional
        If m.Groups("byval").Success Then modifiers = modifiers Or SymbolModifiers.ByVal
        If m.Groups("byref").Success Then modifiers = modifiers Or SymbolModifiers.ByRef
        If m.Groups("paramarray").Success Then modifiers = modifiers Or SymbolModifiers.ParamArray Or SymbolModifiers.Array
        If m.Groups("array").Success Then modifiers = modifiers Or SymbolModifiers.Array
        Dim symb As New VBSymbol(m.Groups("name").Value, stat, parent, SymbolKind.Parameter, SymbolScope.None, modifiers, _item.ImplicitTypes)
        If m.Groups("type").Success Then symb.TypeName = m.Groups("type").Value
        If m.Groups("value").Success Then symb.Value = m.Groups("value").Value.Trim()
        MarkMissingAs(symb, m)
    End Sub

    ''' <summary>
    ''' A declaration with neither As nor a type character is typed by default (Def or Variant),
    ''' which MissingAs records.
    ''' </summary>
    Private Shared Sub MarkMissingAs(symb As VBSymbol, m As Match)
        If Not m.Groups("type").Success AndAlso Not Regex.IsMatch(m.Groups("name").Value, "[%&!#@$]$") Then symb.SetModifiers(SymbolModifiers.MissingAs)
    End Sub

    ''' <summary>
    ''' Get, Let and Set of one property are children of one Property symbol, which is a member
    ''' of the item and is kept in Properties. Its type and parameters come from Get, otherwise
    ''' from Let or Set without their value parameter; the parameters come first among its
    ''' children.
    ''' </summary>
    Private Sub AddPropertyAccessor(stat As VBStatement, accessor As VBSymbol)
        Dim propData As VBPropertyData = Nothing
        Dim mainSymbol As VBSymbol
        If Not _item.Properties.TryGetValue(accessor.Name, propData) Then
            mainSymbol = New VBSymbol(accessor.Name, stat, _item.Symbol, SymbolKind.Property, accessor.Scope)
            propData = New VBPropertyData(mainSymbol)
            _item.Properties.Add(accessor.Name, propData)
            RegisterMember(mainSymbol)
            Dim parameters As VBSymbolCollection = accessor.Parameters
            Dim count As Integer = parameters.Count
            If accessor.Kind <> SymbolKind.PropertyGet AndAlso count > 0 Then
                count -= 1
                mainSymbol.TypeName = parameters(count).TypeName
                If parameters(count).IsArray Then mainSymbol.SetModifiers(SymbolModifiers.Array)
            End If
            For index As Integer = 0 To count - 1
                parameters(index).CreateCloneSymbol(parameters(index).Name, mainSymbol)
            Next
        Else
            mainSymbol = propData.Symbol
            Dim scope As SymbolScope = VBSymbols.HigherVisibilityScope(mainSymbol.Scope, accessor.Scope)
            If scope <> mainSymbol.Scope AndAlso _item.PrivateSymbols.Remove(mainSymbol) Then _item.PublicSymbols.Add(mainSymbol)
            mainSymbol.Scope = scope
        End If
        accessor.Parent = mainSymbol
        mainSymbol.Symbols.Add(accessor)
        Select Case accessor.Kind
            Case SymbolKind.PropertyGet
                propData.GetSymbol = accessor
                mainSymbol.TypeName = accessor.TypeName
                If accessor.TestModifiers(SymbolModifiers.MissingAs) Then mainSymbol.SetModifiers(SymbolModifiers.MissingAs)
                If accessor.IsArray Then mainSymbol.SetModifiers(SymbolModifiers.Array)
            Case SymbolKind.PropertyLet
                propData.LetSymbol = accessor
            Case SymbolKind.PropertySet
                propData.SetSymbol = accessor
        End Select
    End Sub

    ''' <summary>
    ''' Members of the item: Private ones in PrivateSymbols, all others in PublicSymbols.
    ''' </summary>
    Private Sub RegisterMember(symb As VBSymbol)
        If symb.Scope = SymbolScope.Private Then
            _item.PrivateSymbols.Add(symb)
        Else
            _item.PublicSymbols.Add(symb)
        End If
    End Sub

    ''' <summary>
    ''' Member attributes: VB_UserMemId 0 marks the default member, -4 the enumerator;
    ''' VB_MemberFlags &amp;H4 marks a bindable property and &amp;H20 the one bound to DataField.
    ''' Only members declared in the code are marked, not the inherited ones.
    ''' </summary>
    Private Sub ApplyMemberAttributes()
        For Each pair As KeyValuePair(Of String, String) In _item.Attributes
            Dim m As Match = Regex.Match(pair.Key, "^(?<member>[^.]+)\.VB_(?<attr>(Var)?UserMemId|MemberFlags)$", RegexOptions.IgnoreCase)
            If Not m.Success Then Continue For
            Dim member As String = m.Groups("member").Value
            Dim bits As SymbolModifiers = SymbolModifiers.None
            If m.Groups("attr").Value.EndsWith("UserMemId", StringComparison.OrdinalIgnoreCase) Then
                If pair.Value = "0" Then
                    _item.DefaultMemberName = member
                    bits = SymbolModifiers.Default
                ElseIf pair.Value = "-4" Then
                    _item.NewEnumMember = member
                    bits = SymbolModifiers.Enumerator
                End If
            ElseIf Regex.IsMatch(pair.Value, "^[0-9A-Fa-f]{1,8}$") Then
                Dim flags As Integer = System.Convert.ToInt32(pair.Value, 16)
                If (flags And &H4) <> 0 Then _item.BindableProperties.Add(member)
                If (flags And &H20) <> 0 Then _item.DataFieldProperty = member
            End If
            If bits = SymbolModifiers.None Then Continue For
            For Each symb As VBSymbol In _item.Symbol.Symbols
                If EqualStrings(symb.Name, member) AndAlso symb.Statement IsNot Nothing Then symb.SetModifiers(bits)
            Next
            Dim propData As VBPropertyData = _item.GetProperty(member)
            If propData Is Nothing Then Continue For
            For Each accessor As VBSymbol In {propData.GetSymbol, propData.LetSymbol, propData.SetSymbol}
                If accessor IsNot Nothing Then accessor.SetModifiers(bits)
            Next
        Next
    End Sub

#End Region

#Region "Text helpers"

    ''' <summary>
    ''' Splits at the commas that are outside parentheses and string literals.
    ''' </summary>
    Private Shared Function SplitList(text As String) As List(Of String)
        Dim result As New List(Of String)
        Dim level As Integer = 0
        Dim inString As Boolean = False
        Dim start As Integer = 0
        For index As Integer = 0 To text.Length - 1
            Select Case text.Chars(index)
                Case """"c : inString = Not inString
                Case "("c : If Not inString Then level += 1
                Case ")"c : If Not inString Then level -= 1
                Case ","c
                    If Not inString AndAlso level = 0 Then
                        result.Add(text.Substring(start, index - start))
                        start = index + 1
                    End If
            End Select
        Next
        result.Add(text.Substring(start))
        Return result
    End Function

    ''' <summary>
    ''' text starts with "("; returns the index of the matching ")", or the last index.
    ''' </summary>
    Private Shared Function FindClosingParenthesis(text As String) As Integer
        Dim level As Integer = 0
        Dim inString As Boolean = False
        For index As Integer = 0 To text.Length - 1
            Select Case text.Chars(index)
                Case """"c : inString = Not inString
                Case "("c : If Not inString Then level += 1
                Case ")"c
                    If Not inString Then
                        level -= 1
                        If level = 0 Then Return index
                    End If
            End Select
        Next
        Return text.Length - 1
    End Function

#End Region

End Class
