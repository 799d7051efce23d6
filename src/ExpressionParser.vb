' Turns the token arrays of one project item's statements into VBArgument expression trees and
' attaches them to each statement. While it parses, it records symbol references, error-handling
' and label facts for each procedure, array ranks, method argument-type patterns and the
' interfaces the item implements. Parse is the entry point: it walks BeforeStatements and then
' Statements through ParseStatementCore, which dispatches on the statement keyword. ParseArgument
' is the central operator-precedence parser, and ParseAssignment, ParseIndices, ParseOpenStatement
' and ParseArguments are all built on it. Name resolution and MarkAsReferenced read the item's
' symbol stack and WithStack, so Sub/End Sub and With/End With must push and pop them in pairs.
Imports System.Text.RegularExpressions
Imports VBLibrary

Public Class ExpressionParser
    ''' <summary>
    ''' Cached from the project item at construction; gives access to GlobalClasses and to the
    ''' solution-wide lock and MethodOverloads table, which other parsers share.
    ''' </summary>
    Private ReadOnly _project As VBProject
    Private ReadOnly _projectItem As VBProjectItem
    ''' <summary>
    ''' Set to True while parsing a compiler-directive expression that uses something this class
    ''' cannot evaluate at compile time. Nothing in this class clears it, so once set it stays True
    ''' for the life of this parser.
    ''' </summary>
    Private _invalidCompileTimeExpression As Boolean
    ''' <summary>
    ''' Whole-token literal matcher whose alternatives are tried in order: a quoted string, a #...#
    ''' date, a number that may start with #, + or -, &amp;H hex, &amp;O octal, or a decimal.
    ''' Because the int branch accepts a leading # and any characters after the first digit, a
    ''' file-number token such as #1 also counts as a literal, and most tokens that start with a
    ''' digit match that branch.
    ''' </summary>
    Private Shared ReadOnly s_literalRegex As Regex = New Regex("^((?<string>"".*?"")|(?<date>#.+?#)|(?<int>[#+-]?\d.*[%&]?)|(?<hex>&H[0-9A-F]+[%&]?)|(?<oct>&O[0-7]+[%&]?)|(?<dec>[+-]?\.?\d.*[!#@]?))$", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Words that end an expression, but only once an operand is complete (needsOperand False).
    ''' This lets a keyword such as Then or Step stop an If or For expression. Comma and To are also
    ''' listed, and ParseArgument treats those two as terminators whatever the operand state is.
    ''' </summary>
    Private Shared ReadOnly s_sentinelTokens As String() = {",", "then", "else", "elseif", "end", "to", "goto", "gosub", "in", "as", "for", "step"}

    ''' <summary>
    ''' The project is taken from the item once, so every later lookup of shared project state goes
    ''' through the same instance.
    ''' </summary>
    Public Sub New(projectItem As VBProjectItem)
        _projectItem = projectItem
        _project = _projectItem.Project
    End Sub

    ''' <summary>
    ''' Unless the argument is in object context, appends the parameterless default member of its
    ''' rightmost operand as a dot node. An object operand used in an expression, such as a control
    ''' in an arithmetic expression, thus becomes obj.DefaultMember. arg is ByRef because the
    ''' caller's variable is replaced with the new dot node. Nothing changes when the operand has no
    ''' default member.
    ''' </summary>
    Private Sub AppendDefaultMemberIfObject(ByRef arg As VBArgument, Optional argKind As ArgumentKind = ArgumentKind.Scalar)
        'Safeguard for objects
        If argKind <> ArgumentKind.Object Then
            Dim defaultSymbol As VBSymbol = arg.GetRightmostOperand().GetDefaultSymbol(_projectItem, False)
            If defaultSymbol IsNot Nothing Then
                Dim defaultArg As New VBArgument(defaultSymbol, ArgumentKind.Scalar)
                arg = New VBArgument(VBSymbols.DotSymbol, arg, defaultArg)
                MarkAsReferenced(defaultSymbol)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A ByRef, non-array parameter typed Variant or Object can receive an object from the callee.
    ''' The variant, non-array variable passed to it is therefore flagged CanContainObject. ByVal
    ''' and array parameters return early, and so does a Nothing parameter, which happens for extra
    ''' ParamArray arguments.
    ''' </summary>
    Private Sub CheckCanContainObject(paramSymb As VBSymbol, newArg As VBArgument)
        If paramSymb Is Nothing OrElse paramSymb.TestModifiers(SymbolModifiers.ByVal) OrElse paramSymb.IsArray Then Return
        If IsAnyOf(paramSymb.EvalAssumedTypeSymbol(_projectItem).Name, "Variant", "Object") Then
            Dim argSymbol As VBSymbol = newArg.GetRightmostOperand().Symbol
            If Not argSymbol.IsArray AndAlso argSymbol.IsVariant Then
                argSymbol.SetModifiers(SymbolModifiers.CanContainObject)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the single instance variable that stands for a global or external class, creating it
    ''' on first use. The key is "Parent.Name". The variable name replaces the dots with underscores
    ''' and adds GlobalObjectSuffix; for example, parent Lib and class Foo give the key Lib.Foo and
    ''' a variable starting Lib_Foo. The lookup and the insertion happen under the solution lock, so
    ''' concurrent parsers reuse one instance per class.
    ''' </summary>
    Private Function CheckCreateGlobalInstance(symbol As VBSymbol) As VBSymbol
        Dim className As String = OutputCode.FormatCode("§0.§1", symbol.Parent.Name, symbol.Name)
        Dim instSymbol As VBSymbol = Nothing
        SyncLock _project.Solution.Locker
            If Not _project.GlobalClasses.TryGetValue(className, instSymbol) Then
                instSymbol = New VBSymbol(className.Replace("."c, "_"c) + TranslateHelpers.GlobalObjectSuffix, Nothing, _projectItem.Symbol, SymbolKind.ClassVar, SymbolScope.Public)
                instSymbol.TypeName = className
                instSymbol.TypeSymbol = symbol
                _project.GlobalClasses.Add(className, instSymbol)
            End If
        End SyncLock
        Return instSymbol
    End Function

    ''' <summary>
    ''' When the statement text calls Err.Raise with one of the listed error numbers (with or
    ''' without Call or an opening parenthesis), the name of the procedure now on the symbol stack
    ''' is added to RuntimeOnlyProperties. Without a current symbol (CanPeekSymbol False), nothing
    ''' is recorded.
    ''' </summary>
    Private Sub CheckErrRaise(text As String)
        If Regex.IsMatch(text, "(Call\s+)?\bErr\.Raise[(]?\s*(383|387|394)\b", RegexOptions.IgnoreCase) AndAlso _projectItem.CanPeekSymbol Then
            _projectItem.RuntimeOnlyProperties.Add(_projectItem.PeekSymbol.Name)
        End If
    End Sub

    ''' <summary>
    ''' Prepares a declared variable or UDT field. It records the current procedure as a referencer
    ''' of the variable's type, or, for a fixed-length string whose size is a constant name, of that
    ''' constant. For arrays with explicit bounds, it replaces the bound texts in Value with parsed
    ''' VBArgument trees.
    ''' </summary>
    Private Sub ConvertSymbolIndices(symbol As VBSymbol)
        ' Fixed strings take the other branch: only a non-numeric size (a named constant) needs a
        ' reference, while a literal size such as 10 needs none.
        If Not symbol.IsFixedString Then
            Dim typeSymbol As VBSymbol = symbol.EvalTypeSymbol(_projectItem)
            If typeSymbol IsNot Nothing Then typeSymbol.AddReferencingSymbol(_projectItem.PeekSymbol)
        ElseIf Not IsNumeric(symbol.FixedStringSize) Then
            Dim fixedStringSizeSymbol As VBSymbol = _projectItem.FindSymbol(symbol.FixedStringSize, Nothing, False, Nothing, "")
            If fixedStringSizeSymbol IsNot Nothing Then fixedStringSizeSymbol.AddReferencingSymbol(_projectItem.PeekSymbol)
        End If

        'Parse the array bounds expressions.
        If symbol.IsArray AndAlso Not symbol.IsUnitializedArray Then
            Dim args As String() = DirectCast(symbol.Value, String())
            Dim arrayArgs As VBArgument() = New VBArgument(args.Length - 1) {}

            For i As Integer = 0 To args.Length - 1
                Dim exprTokens As String() = ParseHelpers.GetTokens(args(i), False)
                Dim exprIndex As Integer = 0
                ' Each bound text is tokenised and parsed on its own, starting at token 0, so one
                ' bound's tokens never run into the next.
                arrayArgs(i) = ParseArgument(exprTokens, exprIndex, ArgumentKind.Scalar)
            Next

            symbol.Value = arrayArgs
        End If
    End Sub

    ''' <summary>
    ''' Rewrites VB6 graphics syntax into a flat argument list that starts with a GraphicsOptions
    ''' expression. For example, tokens Line ( ( 1 , 2 ) - ( 3 , 4 ) , c , B ) become Line (
    ''' GraphicsOptions.Box , 1 , 2 , 3 , 4 , c ). Print and Write are handed to
    ''' ConvertTokensForPrintMethod instead. symbol is ByRef only so that the print path can swap
    ''' it.
    ''' </summary>
    Private Function ConvertTokensForGraphicMethod(ByRef symbol As VBSymbol, context As VBSymbol, tokens As String(), index As Integer) As String()
        Dim methodName As String = symbol.Name.ToLower
        If StartsWithAnyOf(methodName, "print", "write") Then Return ConvertTokensForPrintMethod(symbol, context, tokens, index)

        Dim newTokens As New List(Of String)()
        Dim options As String = String.Empty
        ' Line and Scale keep formal (coordinate) mode open until two point pairs have been read;
        ' every other method leaves it after the first pair.
        Dim isLine As Boolean = methodName = "line"
        Dim isScale As Boolean = methodName = "scale"
        Dim formal As Boolean = True
        Dim coordinates As Integer = 0
        Dim parens As Integer = 0

        ' Skips the opening parenthesis that a call§ statement gains when it is rewritten as
        ' Method(args), so the first coordinate's own parenthesis is counted at depth 0.
        If tokens(index) = "(" Then index += 1

        For i As Integer = index To tokens.Length - 1
            Dim token As String = tokens(i)
            ' Outer parentheses of a coordinate pair are dropped and counted, while nested
            ' parentheses, such as those of a function call inside a coordinate, are kept.
            If token = "(" Then
                If parens = 0 AndAlso formal Then
                    token = String.Empty
                    coordinates += 1
                End If
                parens += 1
            ElseIf token = ")" Then
                parens -= 1
                If parens = 0 AndAlso formal Then
                    token = String.Empty
                    If Not (isLine OrElse isScale) OrElse coordinates >= 2 Then
                        formal = False
                    End If
                End If
            ElseIf token = "-" AndAlso parens = 0 AndAlso formal Then
                token = If(coordinates > 0, ",", String.Empty)
            ElseIf EqualStrings(token, "Step") AndAlso parens = 0 AndAlso formal Then
                options += " Or GraphicsOptions.Step" & If(coordinates = 1, "2", String.Empty)
                token = String.Empty
            ElseIf isLine AndAlso IsAnyOf(token, "B", "BF") AndAlso i >= tokens.Length - 3 Then
                options += " Or GraphicsOptions.Box" & If(EqualStrings(token, "BF"), "Filled", String.Empty)
                token = String.Empty
                newTokens.RemoveAt(newTokens.Count - 1) 'Remove the previous comma.
                If newTokens(newTokens.Count - 1) = "," Then
                    newTokens.RemoveAt(newTokens.Count - 1)
                End If
            End If
            ' Emptied tokens are left out, but the final token is always kept even when it is
            ' empty, so the list keeps its terminator.
            If token.Length > 0 OrElse i = tokens.Length - 1 Then
                newTokens.Add(token)
            End If
        Next

        'Copy the symbol and its arguments names.
        For i As Integer = 0 To index - 1
            newTokens.Insert(i, tokens(i))
        Next

        ' Scale takes no options argument, so it only gets its coordinates flattened.
        If Not isScale Then
            If options.Length = 0 Then
                options = "GraphicsOptions.None"
            Else
                ' Each flag was appended as " Or X", so dropping the first four characters removes
                ' the leading " Or ". Splitting on spaces then yields tokens such as
                ' GraphicsOptions.Step, Or and GraphicsOptions.Box, which are inserted as the
                ' first argument.
                options = options.Substring(4)
            End If
            Dim pos As Integer = index
            For Each [option] As String In options.Split(" "c)
                newTokens.Insert(pos, [option])
                pos += 1
            Next
            newTokens.Insert(pos, ",")
        End If

        Return newTokens.ToArray()
    End Function

    ''' <summary>
    ''' Turns the VB6 Print/Write separator syntax into a comma-separated argument list. A semicolon
    ''' joins items; a comma adds a Tab marker for Print (Write adds none); a file Print adds SPC(0)
    ''' where a semicolon stood. When the list does not end with a separator or a Tab/Spc/# item,
    ''' symbol becomes the ...Line variant: Print a; b becomes PrintLine(a, b), while Print a; stays
    ''' Print(a).
    ''' </summary>
    Private Function ConvertTokensForPrintMethod(ByRef symbol As VBSymbol, context As VBSymbol, tokens As String(), index As Integer) As String()
        'Copy the symbol and its non-last argument infos.
        Dim newTokens As New List(Of String)
        For i As Integer = 0 To index - 1
            newTokens.Add(tokens(i))
        Next
        newTokens.Add("(")

        ' An explicit opening parenthesis (from the call§ rewrite) is skipped. Any other non-empty
        ' token here is only reported through ConditionalBreak.
        If tokens(index) = "(" Then
            index += 1
        ElseIf tokens(index) <> String.Empty AndAlso VB6SpecialMethods.ConditionalBreak(0) Then
            Debugger.Break()
        End If

        'Now convert the last argument (a ParamArray array).
        Dim parens As Integer = 0
        ' hasSpace means the last item was Tab, Spc or a #file token, after which the next
        ' separator adds no Tab of its own. gotSeparator and gotSpc remember a pending separator
        ' until the next real item is added.
        Dim hasSpace As Boolean = False
        Dim gotSeparator As Boolean = False
        Dim gotSpc As Boolean = False
        ' The _Dash names are given by ParseArgument to Print and Write when a #file argument
        ' follows them.
        Dim isPrintToFile As Boolean = IsAnyOf(symbol.Name, "Print_Dash")
        Dim isWriteToFile As Boolean = IsAnyOf(symbol.Name, "Write_Dash")
        For i As Integer = index To tokens.Length - 1
            Dim curToken As String = tokens(i)
            ' An empty token or an unmatched closing parenthesis ends the argument list.
            If curToken = String.Empty Then Exit For

            'Handle argument values.
            If curToken = "(" Then
                parens += 1
            ElseIf curToken = ")" Then
                If parens = 0 Then Exit For
                parens -= 1
            ElseIf parens <= 0 Then
                'Handling separators.
                If curToken = ";" Then
                    gotSeparator = True
                    ' Right after Tab/Spc, a semicolon only clears that state. Otherwise it marks
                    ' a semicolon join (gotSpc), which a file Print turns into SPC(0).
                    If hasSpace Then hasSpace = False Else gotSpc = True
                    curToken = String.Empty
                ElseIf curToken = "," Then
                    If Not hasSpace AndAlso Not isWriteToFile Then
                        newTokens.Add(",") : newTokens.Add("Tab")
                    ElseIf isPrintToFile AndAlso i >= 1 AndAlso IsAnyOf(tokens(i - 1), "Tab", "Spc") Then
                        newTokens.Add(",") : newTokens.Add("Tab")
                    End If
                    hasSpace = False
                    gotSeparator = True
                    curToken = String.Empty
                ElseIf IsAnyOf(curToken, "Tab", "Spc") Then
                    hasSpace = True
                    gotSpc = False
                ElseIf curToken.StartsWithChar("#"c) Then
                    hasSpace = True
                End If
            End If

            'Append the current token.
            If curToken.Length > 0 Then
                If gotSpc AndAlso isPrintToFile Then
                    ' Example for a file Print: Print #1, a; b becomes Print_Dash(#1, a, SPC(0),
                    ' b).
                    newTokens.Add(",") : newTokens.Add("SPC(0)") : newTokens.Add(",")
                ElseIf gotSeparator Then
                    newTokens.Add(",")
                End If
                newTokens.Add(curToken)
                gotSeparator = False
                gotSpc = False
            End If
        Next

        ' A trailing separator or Tab/Spc item suppresses the newline, so only lists that end with
        ' an item get the Line variant. If no such method can be found, the symbol is renamed in
        ' place.
        If Not hasSpace AndAlso Not gotSeparator Then
            Dim methodSymbol As VBSymbol = _projectItem.FindSymbol(symbol.Name + "Line", context, False, Nothing, "")
            If methodSymbol IsNot Nothing Then
                symbol = methodSymbol
            Else
                symbol.Name += "Line"
            End If
        End If

        newTokens.Add(")")
        ' Ends the list with an empty token, in the same way that ConvertTokensForGraphicMethod
        ' keeps the empty last token.
        newTokens.Add(String.Empty)
        Return newTokens.ToArray()
    End Function

    ''' <summary>
    ''' Builds a Public Function symbol with no parent, named after the token and returning Object,
    ''' for members that cannot be resolved statically. A ParamArray parameter of type Object is
    ''' constructed with this symbol as its parent.
    ''' </summary>
    Private Function CreateLateBoundSymbol(token As String) As VBSymbol
        'Create symbol.
        Dim symbol As New VBSymbol(token, Nothing, Nothing, SymbolKind.Function, SymbolScope.Public)
        symbol.NetType = Types.Object
        Dim argSymbol As New VBSymbol("lateboundparams§", Nothing, symbol, SymbolKind.Parameter, SymbolScope.None, SymbolModifiers.ParamArray)
        argSymbol.TypeName = "Object"
        Return symbol
    End Function

    ''' <summary>
    ''' Returns the topmost operator that is not a member-access dot, so a.b.c does not hide a
    ''' TypeOf, Is, AddressOf or New beneath it. Stack.ToArray lists items from the top down; if
    ''' every operator is a dot, the top one is returned.
    ''' </summary>
    Private Function GetTosOperator(opStack As Stack(Of VBSymbol)) As VBSymbol
        For Each item As VBSymbol In opStack.ToArray()
            If item.Name <> "." Then Return item
        Next
        Return opStack.Peek
    End Function

    ''' <summary>
    ''' Links the symbol to the procedure or item on top of the symbol stack in both directions. It
    ''' then follows the symbol's type one level (isTypeSymbol stops further recursion) and, for an
    ''' enum item, its parent enum. Me, Nothing and an empty symbol stack record nothing. The input
    ''' symbol is returned unchanged.
    ''' </summary>
    Private Function MarkAsReferenced(symbol As VBSymbol, Optional isTypeSymbol As Boolean = False) As VBSymbol
        If symbol IsNot Nothing AndAlso symbol.Name <> "Me" Then
            Dim parentSymbol As VBSymbol = _projectItem.PeekSymbol
            If parentSymbol Is Nothing Then Return symbol
            symbol.AddReferencingSymbol(parentSymbol)
            parentSymbol.AddReferencedSymbol(symbol)
            If Not isTypeSymbol AndAlso symbol.TypeSymbol IsNot Nothing Then
                MarkAsReferenced(symbol.TypeSymbol, True)
                If symbol.Kind = SymbolKind.EnumItem AndAlso symbol.Parent IsNot Nothing Then
                    MarkAsReferenced(symbol.Parent, True)
                End If
            End If
        End If
        Return symbol
    End Function

    ''' <summary>
    ''' The item symbol is pushed first and the With stack emptied, so top-level statements resolve
    ''' against the item. BeforeStatements are parsed before Statements, and the symbol is popped
    ''' before interface flags are derived from the parsed state.
    ''' </summary>
    Public Sub Parse()
        _projectItem.PushSymbol(_projectItem.Symbol, True)
        _projectItem.WithStack.Clear()
        For statIndex As Integer = 0 To _projectItem.BeforeStatements.Count - 1
            ParseStatement(_projectItem.BeforeStatements, statIndex)
        Next
        For statIndex As Integer = 0 To _projectItem.Statements.Count - 1
            ParseStatement(_projectItem.Statements, statIndex)
            ' Runs between statements; ParseStatement lets UserCanceledException escape, so a
            ' cancel stops the whole parse.
            ParseHelpers.CheckEscapeKeyIsPressed(statIndex)
        Next
        _projectItem.PopSymbol()

        ' Runs after every statement has been parsed, so it sees the item state that the
        ' statements have set.
        UpdateInterfaceList()
    End Sub

    'Builds an argument tree from the tokens of an expression.
    Friend Function ParseArgument(ByRef tokens As String(), ByRef index As Integer, Optional argKind As ArgumentKind = ArgumentKind.Scalar, Optional nestLevel As Integer = 0) As VBArgument
        'Declare the symbol and the element stack.
        Dim symStack As New Stack(Of VBSymbol)
        Dim argStack As New Stack(Of VBArgument)
        ' A nestLevel of -1 (used for assignment targets) makes "=" end the expression, and call
        ' arguments are parsed at nestLevel + 1.
        Dim needsOperand As Boolean = True
        Dim done As Boolean = False
        Dim startIndex As Integer = index
        Dim prevToken As String = String.Empty

        'Push the sentinel.
        Dim parentSymbol As VBSymbol = Nothing
        ' The start§ sentinel stays at the bottom of the stack. Only end§ or an unmatched ")"
        ' reaching it pops it and finishes the loop.
        symStack.Push(VBSymbols.LanguageOperators("start§"))

        Do Until done
            ' Holds the previous token so that a name after a dot is never looked up as an
            ' operator; for example, the End in obj.End stays a member name.
            Dim lastToken As String = prevToken
            prevToken = tokens(index)
            index += 1

            'Detect the end of the expression.
            If index >= tokens.Length OrElse
                (prevToken = "=" AndAlso nestLevel < 0) OrElse
                IsAnyOf(prevToken, ",", "To") OrElse
                (IsAnyOf(prevToken, s_sentinelTokens) AndAlso Not needsOperand) Then
                ' A terminator word right after a dot is a member name, not an end. An expression
                ' with nothing parsed gets a MissingValueSymbol, so the empty slot in f(a, , c)
                ' still takes a position.
                If index < 2 OrElse tokens(index - 2) <> "." Then
                    prevToken = "end§"
                    If argStack.Count = 0 AndAlso symStack.Count = 1 Then
                        argStack.Push(New VBArgument(VBSymbols.MissingValueSymbol, ArgumentKind.Scalar))
                    End If
                End If
            ElseIf argKind = ArgumentKind.ReDim AndAlso ParseHelpers.IsEndOfArrayName(tokens, index - 1) Then
                prevToken = "end§"
            ElseIf needsOperand AndAlso IsAnyOfChar(prevToken, "+"c, "-"c) Then
                ' A + or - in operand position is unary and is looked up under its § name, so -x
                ' is not read as a subtraction.
                prevToken &= "§"
            ElseIf prevToken = "!" Then
                Dim arg As VBArgument
                If Not needsOperand Then
                    arg = argStack.Peek()
                Else
                    arg = _projectItem.WithStack.Peek().GetRightmostOperand()
                End If
                ' On a form, a!b names a control, so ! is treated as a plain dot: Form1!Text1 is
                ' read as Form1.Text1.
                If arg.Symbol.EvalTypeSymbol(_projectItem).Kind = SymbolKind.Form OrElse arg.Symbol.TypeSymbol.FullName = "VB.Form" Then
                    prevToken = "."
                End If
            End If

            'Parse the current token.
            Dim op1 As VBSymbol = Nothing
            If lastToken <> "." Then VBSymbols.LanguageOperators.TryGetValue(prevToken, op1)
            If s_literalRegex.Match(prevToken).Success Then
                'Literal.
                If ParseHelpers.IsFileNumber(prevToken) Then prevToken = prevToken.Substring(1) 'Strip the # prefix from file number literals.
                prevToken = OutputCode.UnescapeString(prevToken)
                Dim litSymbol As New VBSymbol(prevToken, SymbolKind.Literal)
                'Make sure to pick up the corresponding unary - or + operator for the current literal, if any.
                If IsAnyOf(symStack.Peek.Name, "+§", "-§") AndAlso IsNumeric(prevToken) Then
                    prevToken = symStack.Pop.Name.Chars(0) & prevToken
                    litSymbol = New VBSymbol(prevToken, SymbolKind.Literal)
                End If
                argStack.Push(New VBArgument(litSymbol, ArgumentKind.Scalar))
                needsOperand = False
            ElseIf op1 Is Nothing Then
                'If op1 Is Nothing, then prevToken must be a name.
                If argKind = ArgumentKind.CompilerDirective Then
                    Dim paramSymbol As VBSymbol = Nothing
                    If IsAnyOf(prevToken, "Abs", "Sgn", "Len", "LenB") Then
                        paramSymbol = _projectItem.FindSymbol(prevToken, parentSymbol, False, Nothing, "")
                        'We can't evaluate some string functions at compile time. For example, Len("test").
                        _invalidCompileTimeExpression = True
                    ElseIf Not _projectItem.CompilerConstants.TryGetValue(prevToken, paramSymbol) Then
                        paramSymbol = New VBSymbol("0", SymbolKind.Literal, CObj(0), Types.Integer)
                        If prevToken.StartsWith("vb", StringComparison.Ordinal) Then
                            'We don't recognize all of VB's Const conditional compilation members yet.
                            _invalidCompileTimeExpression = True
                        End If
                    ElseIf Not IsNumeric(paramSymbol.Value.ToString()) Then
                        'The const value contains a function call or multiple sub-expressions. #If FOPTIMIZELOOPS = (MinimumMemory OR MinimumTime) Then.
                        Dim hasFunctionCall As Boolean = False
                        ' A constant defined by an expression is evaluated recursively, and the
                        ' rendered result is stored back into its Value, so later directives see
                        ' the computed text.
                        Dim value As String = VBArgument.EvaluateAndRender(paramSymbol.Value.ToString(), _projectItem, ArgumentKind.CompilerDirective, hasFunctionCall)
                        If hasFunctionCall Then
                            _invalidCompileTimeExpression = True
                        End If
                        paramSymbol.Value = value
                    End If
                    Dim paramArg As New VBArgument(paramSymbol, ArgumentKind.Scalar)
                    MarkAsReferenced(paramSymbol)
                    argStack.Push(paramArg)
                    needsOperand = False
                ElseIf argKind = ArgumentKind.RaiseEvent Then
                    ' The raised event name comes from the item's EventSymbols table, and a
                    ' missing entry is only reported through ConditionalBreak.
                    Dim paramSymbol As VBSymbol = _projectItem.EventSymbols(prevToken)
                    If paramSymbol Is Nothing AndAlso VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
                    Dim paramArg As New VBArgument(paramSymbol, argKind)
                    argStack.Push(paramArg)
                    needsOperand = False
                Else
                    'Map the token to a symbol.
                    If parentSymbol Is Nothing AndAlso (IsAnyOf(prevToken, "Date", "String", "String$") AndAlso argKind <> ArgumentKind.Type OrElse
                                                       IsAnyOf(prevToken, "Left", "Left$", "Right", "Right$") AndAlso tokens(index) = "(") Then
                        prevToken = "VBA." + prevToken
                    Else
                        ' App, Clipboard, Forms, Printer and similar names after VB or VB.Global
                        ' are resolved under VB.Global.
                        If parentSymbol IsNot Nothing AndAlso IsAnyOf(parentSymbol.Name, "VB", "VB.Global") AndAlso
                            IsAnyOf(prevToken, "App", "Clipboard", "Forms", "Licenses", "Printer", "Printers", "Screen") Then
                            parentSymbol = _projectItem.FindSymbol("VB.Global", Nothing, True, Nothing, "")
                        ElseIf IsAnyOf(prevToken, "Date$", "Time$") Then
                            prevToken = "VBA." + prevToken.Replace("$", "_Dollar")
                        ElseIf IsAnyOf(prevToken, "Print", "Write") AndAlso index < tokens.Length - 2 AndAlso ParseHelpers.IsFileNumber(tokens(index + 1)) Then
                            prevToken += "_Dash"
                        ElseIf IsAnyOf(prevToken, "Size") AndAlso parentSymbol IsNot Nothing AndAlso parentSymbol.NetType Is Types.VB6UserControl Then
                            prevToken += "6"
                        ElseIf parentSymbol Is Nothing AndAlso IsAnyOf(prevToken, "Error") AndAlso index < tokens.Length AndAlso tokens(index) = "." Then
                            Dim fsymbol As VBSymbol = _projectItem.FindSymbol(prevToken, parentSymbol, argKind = ArgumentKind.Type, Nothing, "")
                            If fsymbol.IsFunction AndAlso fsymbol.NetName = "ErrorToString" Then
                                prevToken = "Err"
                            End If
                        ElseIf IsAnyOf(prevToken, "IIf", "Choose", "Switch") AndAlso argKind = ArgumentKind.Scalar Then
                            prevToken = "Scalar_" & prevToken
                        End If
                    End If
                    If ParseHelpers.IsFileNumber(prevToken) Then prevToken = prevToken.Substring(1) 'Strip the # prefix from file number literals.
                    ' Keeps the token as written before TypeCharToTypeName, because an implicitly
                    ' declared local takes this spelling as its name.
                    Dim originalToken As String = prevToken
                    ParseHelpers.TypeCharToTypeName(prevToken, Nothing)
                    Dim symbol As VBSymbol = _projectItem.FindSymbol(prevToken, parentSymbol, argKind = ArgumentKind.Type, _projectItem.Symbol, tokens(index))
                    If symbol IsNot Nothing Then
                        ' In scalar context, a class name (enums excepted) is discarded, and the
                        ' name then falls through to control-array, late-bound or implicit-local
                        ' handling.
                        If argKind = ArgumentKind.Scalar AndAlso symbol.Kind <> SymbolKind.Enum AndAlso symbol.IsClass Then
                            symbol = Nothing
                        ElseIf symbol.TestModifiers(SymbolModifiers.ReturnVariable) AndAlso tokens(index) = "(" AndAlso symbol.IsArray Then
                            symbol = symbol.Parent
                        ElseIf symbol.TestModifiers(SymbolModifiers.ReturnVariable) AndAlso tokens(index) = "(" AndAlso symbol.Parent.IsFunctionOrProperty AndAlso symbol.Parent.ParametersCount > 0 Then
                            symbol = symbol.Parent
                        ElseIf symbol.Kind = SymbolKind.Class AndAlso symbol.TestModifiers(SymbolModifiers.External Or SymbolModifiers.GlobalClass) Then
                            symbol = CheckCreateGlobalInstance(symbol)
                        End If
                    End If
                    ' A member not found on a control array is looked up again on the array's
                    ' element type.
                    If symbol Is Nothing AndAlso parentSymbol IsNot Nothing AndAlso parentSymbol.IsControlArray Then
                        symbol = _projectItem.FindSymbol(prevToken, parentSymbol.TypeSymbol, False, Nothing, "")
                    End If
                    If symbol IsNot Nothing AndAlso StartsWithAnyOf(symbol.GetNetName(Nothing), "VB.", "VBA.") Then _projectItem.RequiresVBAlias = True

                    'If parent is a VB.Form, VB.MDIForm or VB.Control and the member is not visible, try at least to see if a Control exposes that name.
                    If symbol Is Nothing AndAlso parentSymbol IsNot Nothing AndAlso parentSymbol.TypeSymbol IsNot Nothing AndAlso
                        IsAnyOf(parentSymbol.TypeSymbol.FullName, "VB.Form", "VB.MdiForm", "VB.Control") Then
                        Dim netType As Type = ExternalObjectsHelpers.DefaultControlType
                        If EqualStrings(parentSymbol.TypeSymbol.FullName, "VB.Form") Then netType = ExternalObjectsHelpers.DefaultFormType
                        If EqualStrings(parentSymbol.TypeSymbol.FullName, "VB.MdiForm") Then netType = ExternalObjectsHelpers.DefaultMdiFormType
                        If netType.GetMember(prevToken).Length = 0 Then
                            Dim parentArg As VBArgument = argStack.Pop
                            If parentArg.Symbol Is VBSymbols.WithSymbol Then parentArg = _projectItem.WithStack.Peek
                            Dim cvarArg As New VBArgument(_projectItem.FindSymbol("CVar", Nothing, False, Nothing, ""), ArgumentKind.Object)
                            cvarArg.Operands.Add(parentArg)
                            argStack.Push(cvarArg)
                        End If
                    End If

                    ' An unqualified method of a module is qualified with the module name when the
                    ' item's .NET base class has an event with the same .NET name. It is also
                    ' qualified when a non-external class elsewhere carries that name. A module
                    ' type operand and a dot are pushed in front of the method.
                    If symbol IsNot Nothing AndAlso parentSymbol Is Nothing AndAlso symbol.IsMethod AndAlso symbol.Parent IsNot Nothing AndAlso symbol.Parent.Kind = SymbolKind.Module Then
                        Dim netClass As Type = TranslateHelpers.GetNetBaseClass(_projectItem.Kind)
                        If netClass IsNot Nothing AndAlso netClass.GetEvent(symbol.NetName) IsNot Nothing Then
                            'Qualify the method with its module name.
                            argStack.Push(New VBArgument(symbol.Parent, ArgumentKind.Type))
                            symStack.Push(VBSymbols.DotSymbol)
                        Else
                            Dim namedParent As VBSymbol = _projectItem.FindSymbol(symbol.NetName, parentSymbol, True, Nothing, "")
                            If namedParent IsNot Nothing AndAlso namedParent.IsClass AndAlso Not namedParent.IsExternal AndAlso namedParent.Parent IsNot _projectItem.Symbol Then
                                argStack.Push(New VBArgument(symbol.Parent, ArgumentKind.Type))
                                symStack.Push(VBSymbols.DotSymbol)
                            End If
                        End If
                    End If

                    ' With no parent, an unknown name becomes an implicit local of the current
                    ' procedure, typed by the item's ImplicitTypes. It is also registered as
                    ' static when that procedure is Static.
                    If symbol Is Nothing Then
                        If parentSymbol Is Nothing Then
                            'Undefined symbol, assume type local var.
                            If _projectItem.OptionExplicit AndAlso VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
                            symbol = New VBSymbol(originalToken, Nothing, _projectItem.PeekSymbol(), SymbolKind.LocalVar, SymbolScope.None, SymbolModifiers.ImplicitlyDeclared, _projectItem.ImplicitTypes)
                            If _projectItem.PeekSymbol.TestModifiers(SymbolModifiers.Static) Then
                                _projectItem.RegisterStaticVariable(symbol)
                            End If
                        ElseIf parentSymbol.IsVBControlExtender Then
                            'Convert the .Object property of a control extender on the fly.
                            Dim newTokens As New List(Of String)()
                            newTokens.AddRange(tokens)
                            newTokens.Insert(index - 2, ".")
                            newTokens.Insert(index - 1, "Object")
                            tokens = newTokens.ToArray()
                            symbol = parentSymbol.TypeSymbol.Symbols("Object")
                            symbol.NetType = Types.Object

                        ElseIf (parentSymbol.TypeSymbol IsNot Nothing AndAlso (parentSymbol.TypeSymbol.NetType Is Types.Object OrElse parentSymbol.TypeSymbol.Name = "Object")) OrElse
                            parentSymbol.SupportsLateBinding Then

                            'Bind late using a temp symbol attached to the true parent symbol.
                            symbol = CreateLateBoundSymbol(prevToken)
                            ' Late-bound Circle/Line/PSet/Print/Scale are treated as graphic
                            ' methods only at the start of the statement, and only for Print or
                            ' when "(" follows with more than five tokens left.
                            If IsAnyOf(prevToken, "Circle", "Line", "PSet", "Print", "Scale") AndAlso
                                startIndex = 0 AndAlso
                                (EqualStrings(prevToken, "Print") OrElse
                                 (index < tokens.Length - 5 AndAlso tokens(index) = "(")) Then
                                symbol.SetModifiers(SymbolModifiers.GraphicMethod)
                            End If
                        Else
                            'It's a field variable member of an UDT or a property of DAO Recordset from GetRows() function, etc.
                            If VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
                            symbol = CreateLateBoundSymbol(prevToken)
                        End If
                    End If

                    ' Graphic methods have their remaining tokens rewritten, and are then parsed
                    ' as a scalar call on the new token array.
                    If symbol.IsCodeBlock() AndAlso symbol.TestModifiers(SymbolModifiers.GraphicMethod) Then
                        tokens = ConvertTokensForGraphicMethod(symbol, parentSymbol, tokens, index)
                        argKind = ArgumentKind.Scalar
                    End If

                    symbol.EvalTypeSymbol(_projectItem)
                    Dim arg As New VBArgument(symbol, argKind)
                    MarkAsReferenced(symbol)

                    'Qualify members of global classes with their global instance.
                    If Not symbol.IsInProject(_project) AndAlso symbol.IsMethodOrProperty Then
                        If symbol.Parent IsNot Nothing AndAlso symbol.Parent.IsGlobalClass AndAlso (parentSymbol Is Nothing OrElse parentSymbol.Kind = SymbolKind.PrjReference) Then
                            Dim parentProjectItem As VBProjectItem = symbol.Parent.GetProjectItem
                            If parentProjectItem Is Nothing OrElse parentProjectItem.RenderMode <> ClassRenderMode.Module Then
                                Dim instSymbol As VBSymbol = CheckCreateGlobalInstance(symbol.Parent)
                                Dim memberArg As New VBArgument(instSymbol, ArgumentKind.Scalar)
                                argStack.Push(memberArg)
                                symStack.Push(VBSymbols.DotSymbol)
                                parentSymbol = Nothing
                            End If
                        End If
                    End If

                    argStack.Push(arg)
                    needsOperand = False

                    'Drop the Item member of control arrays.
                    If EqualStrings(prevToken, "Item") AndAlso parentSymbol IsNot Nothing AndAlso parentSymbol.IsControlArray Then
                        symStack.Pop()
                        argStack.Pop()
                    End If
                End If
            ElseIf op1.Kind = SymbolKind.Literal Then
                'Sample: "Print #2".
                argStack.Push(New VBArgument(op1, ArgumentKind.Scalar))
                needsOperand = False
            ElseIf op1.Name = "." Then
                'Member reference.
                symStack.Push(op1)
                If needsOperand Then
                    'Unary dot node: .member
                    parentSymbol = _projectItem.WithStack.Peek.GetRightmostOperand.Symbol
                    parentSymbol.EvalTypeSymbol(_projectItem)
                    'Translate to:
                    ' With symbol
                    '    .member
                    Dim arg As New VBArgument(VBSymbols.WithSymbol, _projectItem.WithStack.Peek, Nothing)
                    argStack.Push(arg)
                Else
                    'Binary dot node: lhs.rhs
                    parentSymbol = argStack.Peek.Symbol
                    parentSymbol.EvalTypeSymbol(_projectItem)
                    ' A qualifier that is a project, reference, enum or VBA module is dropped
                    ' together with its dot, so MyEnum.Value is reduced to Value. Other modules
                    ' stay qualified.
                    If parentSymbol.Kind <> SymbolKind.Module OrElse parentSymbol.FullName.StartsWith("VBA.", StringComparison.Ordinal) Then
                        If parentSymbol.IsKindOf(SymbolKind.Project, SymbolKind.PrjReference, SymbolKind.Module, SymbolKind.Enum) Then
                            argStack.Pop()
                            symStack.Pop()
                        End If
                    End If
                End If
                needsOperand = False
            ElseIf op1.Name = "!" Then
                '! is an infix operator that translates to .Item("string_symbol_name").
                Dim parentArg As VBArgument
                Dim memberSymbol As VBSymbol
                If Not needsOperand Then
                    'Convert object!button into object.Item("button").
                    parentArg = argStack.Peek
                    ' Uses the parent's default member, such as a parameterized Item, as the
                    ' function that receives the name after !.
                    memberSymbol = parentArg.Symbol.GetDefaultSymbol(_projectItem)
                Else
                    'Convert With symbol!button into With object.Item("button").
                    parentArg = _projectItem.WithStack.Peek.GetRightmostOperand
                    memberSymbol = parentArg.Symbol.GetDefaultSymbol(_projectItem)
                    If memberSymbol Is Nothing AndAlso parentArg.Symbol.SupportsLateBinding Then
                        argStack.Push(_projectItem.WithStack.Peek)
                    Else
                        argStack.Push(New VBArgument(VBSymbols.WithSymbol, parentArg, Nothing))
                    End If
                End If
                ' With no default member on a late-bound parent, a dummy Object function with one
                ' String ParamArray parameter takes its place.
                If memberSymbol Is Nothing AndAlso parentArg.Symbol.SupportsLateBinding Then
                    'No parameterized default Item property, so use the supplied dummy symbol.
                    memberSymbol = New VBSymbol(prevToken, Nothing, Nothing, SymbolKind.Function, SymbolScope.Public)
                    memberSymbol.TypeName = "Object"
                    Dim argSymbol As New VBSymbol("dummy§", Nothing, memberSymbol, SymbolKind.Parameter, SymbolScope.None, SymbolModifiers.ParamArray)
                    argSymbol.TypeName = "String"
                End If
                MarkAsReferenced(memberSymbol)
                If memberSymbol Is Nothing AndAlso VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
                ' A parameterless default member (for example, a collection-valued property) is
                ' followed through to its own parameterized default with another dot.
                If memberSymbol.ParametersCount = 0 Then
                    argStack.Push(New VBArgument(memberSymbol, ArgumentKind.Scalar))
                    symStack.Push(VBSymbols.DotSymbol)
                    memberSymbol = memberSymbol.GetDefaultSymbol(_projectItem, True)
                    If memberSymbol Is Nothing AndAlso VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
                End If
                If memberSymbol.ParametersCount <> 1 AndAlso VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
                Dim arg As New VBArgument(memberSymbol, ArgumentKind.Scalar)
                ' The token after ! becomes a quoted string literal (square brackets removed)
                ' passed as the single argument, and index skips it. rs!Name is therefore parsed
                ' as rs.Default("Name").
                Dim literal As New VBSymbol(TranslateHelpers.EmbedInQuotes(TranslateHelpers.DropSquareBrackets(tokens(index)), False), SymbolKind.Literal)
                arg.Operands.Add(New VBArgument(literal, ArgumentKind.Scalar))
                argStack.Push(arg)
                symStack.Push(VBSymbols.DotSymbol)
                index += 1
                needsOperand = False
            ElseIf op1.Name = "(" AndAlso index < tokens.Length AndAlso tokens(index) = ")" Then
                't() or t.Item()
                index += 1
                needsOperand = False
            ElseIf op1.Name = "(" And Not needsOperand Then
                'Array index or method call.
                Dim arg As VBArgument = argStack.Peek
                Dim symbol As VBSymbol = arg.GetRightmostOperand.Symbol
                ' A local with the current procedure's name followed by "(" is a recursive call,
                ' so the procedure symbol is used instead.
                If arg.Symbol Is symbol AndAlso symbol.Kind = SymbolKind.LocalVar AndAlso _projectItem.PeekSymbol.Name = symbol.Name Then
                    'A local with the same name as the current procedure is a recursive call, i.e., Name = Name(i).
                    symbol = _projectItem.PeekSymbol
                End If
                ' A second parenthesis group, as in a(1)(2), on a late-bound or array symbol. A
                ' parameterless default is followed to its type's default. A one-parameter default
                ' is inserted as a dot call. Functions and variants instead get a ")(" marker
                ' operand, and rank counting later stops at that marker.
                If (symbol.SupportsLateBinding OrElse symbol.IsArray) AndAlso index >= 2 AndAlso tokens(index - 2) = ")" Then
                    Dim defaultSymbol As VBSymbol = symbol.GetDefaultSymbol(_projectItem, True)
                    If symbol.IsVariableOrParameter(True) AndAlso defaultSymbol IsNot Nothing AndAlso defaultSymbol.ParametersCount = 0 Then
                        'Array of something, i.e., VBArrayRT(Of Object), handle the index in the type symbol.
                        Dim memberType As VBSymbol = defaultSymbol.EvalTypeSymbol(_projectItem)
                        If memberType IsNot Nothing Then defaultSymbol = memberType.GetDefaultSymbol(_projectItem, True)
                    End If
                    If symbol.IsVariableOrParameter(True) AndAlso defaultSymbol IsNot Nothing AndAlso defaultSymbol.ParametersCount = 1 Then
                        'Array of array.
                        defaultSymbol = symbol.GetDefaultSymbol(_projectItem)
                        MarkAsReferenced(defaultSymbol)
                        symStack.Push(VBSymbols.DotSymbol)
                        arg = New VBArgument(defaultSymbol, ArgumentKind.Scalar)
                        argStack.Push(arg)
                        symbol = defaultSymbol
                    ElseIf symbol.IsFunctionOrProperty OrElse
                        symbol.IsVariableOrConstant AndAlso symbol.IsVariant Then
                        'Delay binding.
                        Dim argElem As New VBArgument(New VBSymbol(")(", SymbolKind.Literal), ArgumentKind.Scalar)
                        arg.Operands.Add(argElem)
                    End If
                ElseIf Not symbol.SupportsLateBinding OrElse symbol.IsArray Then
                    ' For an object without parameters, or one already indexed, the default
                    ' member(s) are inserted so x(1) becomes x.Default(1). When the default has no
                    ' parameters, one more default is chained, giving x.P.Q(1).
                    If symbol.ParametersCount = 0 AndAlso Not symbol.IsArray OrElse arg.Operands.Count > 0 Then
                        Dim stackArgs As VBArgument() = argStack.ToArray()
                        ' A parameterized default is requested only when the operand below the top
                        ' is not an object and the symbol is not WithEvents. Otherwise, or when
                        ' that request finds only a parameterless or non-default member, the plain
                        ' default is used.
                        Dim fetchParams As Boolean = (stackArgs.Length <= 1 OrElse Not stackArgs(1).Symbol.IsObject) AndAlso Not symbol.TestModifiers(SymbolModifiers.WithEvents)
                        Dim defaultSymbol As VBSymbol = symbol.GetDefaultSymbol(_projectItem, fetchParams)
                        If fetchParams Then
                            If defaultSymbol Is Nothing OrElse defaultSymbol.ParametersCount = 0 Then
                                defaultSymbol = symbol.GetDefaultSymbol(_projectItem)
                            ElseIf defaultSymbol IsNot Nothing AndAlso defaultSymbol.ParametersCount > 0 AndAlso Not defaultSymbol.IsDefaultProperty Then
                                defaultSymbol = symbol.GetDefaultSymbol(_projectItem)
                            End If
                        End If
                        If defaultSymbol Is Nothing AndAlso VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
                        If defaultSymbol IsNot Nothing Then
                            MarkAsReferenced(defaultSymbol)
                            symStack.Push(VBSymbols.DotSymbol)
                            arg = New VBArgument(defaultSymbol, ArgumentKind.Scalar)
                            argStack.Push(arg)
                            symbol = defaultSymbol
                            If symbol.ParametersCount = 0 AndAlso Not symbol.IsArray Then
                                defaultSymbol = symbol.GetDefaultSymbol(_projectItem, True)
                                If defaultSymbol Is Nothing AndAlso VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
                                symStack.Push(VBSymbols.DotSymbol)
                                arg = New VBArgument(defaultSymbol, ArgumentKind.Scalar)
                                argStack.Push(arg)
                                symbol = defaultSymbol
                            End If
                        End If
                    End If
                End If

                'Parse method parameters.
                Dim argOfs As Integer = 0
                ' For methods, one slot per declared parameter records whether each argument is a
                ' variable or an expression. Omitted and ParamArray arguments keep the enum's
                ' default value.
                Dim argTypes As ArgumentType() = Nothing
                If symbol.IsMethod Then
                    ReDim argTypes(symbol.ParametersCount - 1)
                End If
                ' Each pass parses one argument at nestLevel + 1. The loop stops once the token
                ' just consumed is the closing ")".
                Do
                    Dim paramKind As ArgumentKind = ArgumentKind.Scalar
                    Dim paramSymbol As VBSymbol = Nothing
                    If argKind = ArgumentKind.CompilerDirective Then
                        arg.Operands.Add(ParseArgument(tokens, index, ArgumentKind.CompilerDirective, nestLevel + 1))
                        argOfs += 1
                    ElseIf index < tokens.Length - 1 AndAlso tokens(index + 1) = ":=" Then
                        'Handle named param: t(n := 2)
                        Dim argtext As String = tokens(index)
                        paramSymbol = symbol.Symbols(argtext)
                        index += 2
                        If paramSymbol IsNot Nothing AndAlso paramSymbol.Kind = SymbolKind.Parameter Then
                            paramSymbol.EvalTypeSymbol(_projectItem)
                            If paramSymbol.IsObject Then paramKind = ArgumentKind.Object
                        Else
                            paramSymbol = New VBSymbol(argtext, SymbolKind.Literal, argtext, Types.[String])
                        End If
                        'Add the named param as the rhs and name as literal
                        Dim namedArg As New VBArgument(VBSymbols.NamedArgument, ArgumentKind.Scalar)
                        namedArg.Operands.Add(New VBArgument(paramSymbol, ArgumentKind.Scalar))
                        namedArg.Operands.Add(ParseArgument(tokens, index, paramKind, nestLevel + 1))
                        arg.Operands.Add(namedArg)
                        CheckCanContainObject(paramSymbol, namedArg.Operands(1))
                        'Fill the method argument types array to avoid the need for a costly overload search.
                        If symbol.IsMethod AndAlso Not symbol.IsExternal Then
                            For i As Integer = 0 To arg.Symbol.ParametersCount - 1
                                If symbol.Symbols(i) Is paramSymbol Then
                                    argTypes(i) = If(namedArg.Operands(1).Symbol.IsVariableComponentOrParameter, ArgumentType.Variable, ArgumentType.Expression)
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        'Parse the argument.
                        If symbol IsNot Nothing AndAlso symbol.ParametersCount > 0 Then
                            ' Arguments beyond the declared parameters belong to the ParamArray,
                            ' whose last parameter decides whether they are parsed as objects.
                            If argOfs >= symbol.ParametersCount Then
                                'Handle ParamArray.
                                If symbol.LastParameter.IsObject Then paramKind = ArgumentKind.Object
                            Else
                                paramSymbol = symbol.Parameters(argOfs)
                                paramSymbol.EvalTypeSymbol(_projectItem)
                                If paramSymbol.IsObject AndAlso Not paramSymbol.IsScalar Then paramKind = ArgumentKind.Object
                            End If
                        End If
                        Dim childArg As VBArgument = ParseArgument(tokens, index, paramKind, nestLevel + 1)
                        arg.Operands.Add(childArg)
                        CheckCanContainObject(paramSymbol, childArg)
                        'Copy over the rank of the array passed as argument.
                        If (paramSymbol IsNot Nothing AndAlso paramSymbol.IsArray AndAlso childArg.SymbolIsArray) Then
                            If paramSymbol.ArrayRank = 0 AndAlso childArg.Symbol.GetArrayRankPragma > 1 Then
                                paramSymbol.SetArrayRank(childArg.Symbol.GetArrayRankPragma())
                            ElseIf childArg.Symbol.ArrayRank = 0 AndAlso paramSymbol.GetArrayRankPragma > 1 Then
                                childArg.Symbol.SetArrayRank(paramSymbol.GetArrayRankPragma())
                            End If
                        End If
                        'Fill the method argument types array to avoid the need for a costly overload search.
                        If arg.Symbol.IsMethod AndAlso Not arg.Symbol.IsExternal Then
                            ' Position in the operand list equals parameter position for
                            ' positional arguments. ParamArray slots and arguments beyond the
                            ' declared count are not recorded.
                            Dim argIndex As Integer = arg.Operands.Count - 1
                            If argIndex < arg.Symbol.ParametersCount AndAlso Not arg.Symbol.Parameters(argIndex).TestModifiers(SymbolModifiers.ParamArray) Then
                                argTypes(argIndex) = If(childArg.Symbol.IsVariableComponentOrParameter, ArgumentType.Variable, ArgumentType.Expression)
                            End If
                        End If
                        argOfs += 1
                    End If
                Loop While tokens(index - 1) <> ")" 'Loop until we get to next ")".

                ' Each distinct argument-type pattern of a method is stored once in the
                ' solution-wide MethodOverloads list. The method's entry is found or created, its
                ' patterns scanned and the new one added under the solution lock.
                If symbol.IsMethod Then
                    Dim [overloads] As List(Of ArgumentType()) = Nothing
                    Dim foundOverload As Boolean
                    Dim symbolOverloads As Dictionary(Of VBSymbol, List(Of ArgumentType())) = _project.Solution.MethodOverloads
                    SyncLock _project.Solution.Locker
                        If Not symbolOverloads.TryGetValue(symbol, [overloads]) Then
                            [overloads] = New List(Of ArgumentType())
                            symbolOverloads.Add(symbol, [overloads])
                        End If
                        'Look for an overload with the same argument type array.
                        foundOverload = False
                        For Each argSet As ArgumentType() In [overloads]
                            Dim matches As Boolean = True
                            ' Two patterns match only when every slot is equal; the pattern is
                            ' added only if none of the stored patterns match.
                            For i As Integer = 0 To argTypes.Length - 1
                                If argSet(i) <> argTypes(i) Then
                                    matches = False
                                    Exit For
                                End If
                            Next
                            If matches Then
                                foundOverload = True
                                Exit For
                            End If
                        Next
                        If Not foundOverload Then
                            'Add the argument types of the current overload.
                            [overloads].Add(argTypes)
                        End If
                    End SyncLock
                End If

                If symbol IsNot Nothing Then
                    'Reorder the arguments as specified by the ArgumentOrder attribute.
                    Dim translateAttr As VB6TranslateAttribute = TryCast(symbol.Value, VB6TranslateAttribute)
                    ' ArgumentOrder lists source indices separated by commas. With "2,0,1" and
                    ' operands a,b,c, the result is c,a,b. Indices beyond the operand count are
                    ' skipped, so with only a,b the same order gives a,b. Trailing missing values
                    ' are then trimmed.
                    If translateAttr IsNot Nothing AndAlso translateAttr.ArgumentOrder.Length > 0 Then
                        Dim operandCount As Integer = arg.Operands.Count
                        For Each sourceIndex As String In translateAttr.ArgumentOrder.Split(","c)
                            If CInt(sourceIndex) < operandCount Then
                                arg.Operands.Add(arg.Operands(CInt(sourceIndex)))
                            End If
                        Next
                        'Remove the original operands list since new list now contains the reordered operators.
                        arg.Operands.RemoveRange(0, operandCount)
                        'Remove trailing missing optional parameters.
                        For i As Integer = arg.Operands.Count - 1 To 0 Step -1
                            If arg.Operands(i).Symbol IsNot VBSymbols.MissingValueSymbol Then Exit For
                            arg.Operands.RemoveAt(i)
                        Next
                    End If

                    'Pick the Declare overload that matches the arguments.
                    If arg.Symbol.IsDeclare Then
                        Dim parentProjItem As VBProjectItem = arg.Symbol.Parent.GetProjectItem()
                        If parentProjItem Is Nothing AndAlso VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
                        Dim overload As VBSymbol = parentProjItem.CheckDeclareOverload(arg.Symbol, arg.Operands)
                        If overload IsNot Nothing Then arg.Symbol = overload
                    End If

                    'Set the rank of arrays of unknown rank from the number of indices.
                    If symbol.IsArray AndAlso symbol.IsVariableOrParameter Then
                        ' Indexing an array of unknown rank sets its rank from the number of
                        ' indices before any ")(" marker: a(i, j) gives rank 2. A single index
                        ' leaves the rank unknown.
                        If symbol.GetArrayRankPragma = 0 AndAlso arg.Operands.Count > 1 Then
                            'Count the number of dimensions to create the array with.
                            Dim dims As Integer = 0
                            For i As Integer = 0 To arg.Operands.Count - 1
                                If arg.Operands(i).Symbol.Name = ")(" Then Exit For
                                dims += 1
                            Next
                            If dims > 1 Then symbol.SetArrayRank(dims)
                        End If
                    End If
                End If

                needsOperand = False
            Else
                'Flush the op stack.
                parentSymbol = Nothing
                ' Before a binary operator, outside object context and not under
                ' TypeOf/Is/AddressOf/New, the previous operand gets its parameterless default
                ' member. For an indexed collection whose default is Item, the default of Item's
                ' type is used instead.
                If argStack.Count > 0 AndAlso op1.Kind = SymbolKind.BinaryOperator AndAlso
                    argKind <> ArgumentKind.Object AndAlso
                    Not IsAnyOf(GetTosOperator(symStack).Name, "typeof", "is", "addressof", "new") AndAlso
                    Not IsAnyOf(op1.Name, "is") Then
                    Dim prevArg As VBArgument = argStack.Peek()
                    Dim rightmostOperand As VBArgument = prevArg.GetRightmostOperand()
                    'Append a default member call if the rightmost symbol has no parameters.
                    Dim defaultSymbol As VBSymbol = rightmostOperand.GetDefaultSymbol(_projectItem, False)
                    If defaultSymbol IsNot Nothing AndAlso defaultSymbol.Name = "Item" AndAlso
                        rightmostOperand.Operands.Count > 0 AndAlso rightmostOperand.Symbol.IsCollection AndAlso
                        defaultSymbol.EvalTypeSymbol(_projectItem) IsNot Nothing Then
                        defaultSymbol = defaultSymbol.TypeSymbol.GetDefaultSymbol(_projectItem)
                    End If

                    If defaultSymbol IsNot Nothing AndAlso defaultSymbol.Parameters.Count = 0 Then
                        argStack.Push(New VBArgument(defaultSymbol, ArgumentKind.Scalar))
                        symStack.Push(VBSymbols.DotSymbol)
                        MarkAsReferenced(defaultSymbol)
                    End If
                End If

' Reduction loop. Unary operators skip it and are pushed as prefixes. A closing parenthesis
' meeting "(" wraps the inner tree. end§ or ")" meeting start§ ends the parse. TypeOf ... Is
' parses the type name at once.
PreCheck:
                'Start evaluating the pending sub-expressions.
                If op1.Kind <> SymbolKind.UnaryOperator Then
                    Dim tos As VBSymbol = symStack.Peek
                    If tos.Name = "(" AndAlso op1.Name = ")" Then
                        'Pop through matching parentheses.
                        argStack.Push(New VBArgument(symStack.Pop, argStack.Pop, Nothing))
                        op1 = Nothing
                        needsOperand = False
                        GoTo ProcessToken
                    End If

                    If tos.Name = "start§" AndAlso IsAnyOf(op1.Name, "end§", ")") Then
                        symStack.Pop()
                        done = True
                        GoTo ProcessToken
                    End If

                    If tos.Name = "typeof" AndAlso op1.Name = "is" Then
                        op1 = Nothing
                        argStack.Push(ParseTypeArgument(tokens, index))
                        needsOperand = False
                        GoTo ProcessToken
                    End If

                    ' An incoming operator with a higher priority is pushed; otherwise the top
                    ' operator is reduced and the test repeats. If * has a higher Value than +,
                    ' then a + b * c is pushed until the end, while in a * b + c the product is
                    ' reduced before + is pushed. Equal priorities reduce from left to right.
                    If CInt(op1.Value) > CInt(tos.Value) Then
                        GoTo ProcessToken
                    End If

                    tos = symStack.Pop()
                    If tos.Kind = SymbolKind.UnaryOperator Then
                        Dim arg As VBArgument = argStack.Pop()
                        ' Unary operands get their default member, except under AddressOf and New.
                        ' An AddressOf target is flagged CanContainObject.
                        If Not IsAnyOf(tos.Name, "addressof", "new") Then
                            AppendDefaultMemberIfObject(arg)
                        ElseIf tos.Name = "addressof" Then
                            arg.Symbol.SetModifiers(SymbolModifiers.CanContainObject)
                        End If
                        Dim argUnary As New VBArgument(tos, ArgumentKind.Scalar)
                        argUnary.Operands.Add(arg)
                        argStack.Push(argUnary)
                    Else
                        ' The right operand is popped first. Both sides get default members,
                        ' except for dot, Is and TypeOf.
                        Dim arg1 As VBArgument = argStack.Pop()
                        Dim arg0 As VBArgument = argStack.Pop()
                        If Not IsAnyOf(tos.Name, "typeof", "is", ".") Then
                            'Don't process right side of dot, is or typeof operator.
                            AppendDefaultMemberIfObject(arg0)
                            AppendDefaultMemberIfObject(arg1)
                            ' When both sides have the String type, + is replaced with the &
                            ' operator.
                            If tos.Name = "+" AndAlso
                                arg0.GetRightmostOperand().GetTypeSymbol(_projectItem)?.Name = "String" AndAlso
                                arg1.GetRightmostOperand().GetTypeSymbol(_projectItem)?.Name = "String" Then
                                tos = VBSymbols.LanguageOperators("&")
                            End If
                        End If
                        Dim arg2 As New VBArgument(tos, arg0, arg1)
                        argStack.Push(arg2)
                    End If
                    GoTo PreCheck
                End If

ProcessToken:
                'Push the current constant or operator onto the stack if not done.
                If op1 IsNot Nothing AndAlso Not done Then
                    symStack.Push(op1)
                    needsOperand = True
                    If IsAnyOf(op1.Name, "new") Then 'Avoids processing NewObject.New.
                        argStack.Push(ParseTypeArgument(tokens, index))
                        needsOperand = False
                    End If
                End If
            End If
        Loop

        ' A well-formed expression leaves exactly one tree; any other count is only reported
        ' through ConditionalBreak.
        If argStack.Count <> 1 AndAlso VB6SpecialMethods.ConditionalBreak(1) Then
            Debugger.Break()
        End If
        Dim argument As VBArgument = argStack.Pop()
        'Remove extra unused void elements in the argument operands list.
        For i As Integer = argument.Operands.Count - 1 To 0 Step -1
            If argument.Operands(i).Symbol IsNot VBSymbols.MissingValueSymbol Then Return argument
            argument.Operands.RemoveAt(i)
        Next
        Return argument
    End Function

    ''' <summary>
    ''' Calls ParseArgument repeatedly until the tokens run out. Each call consumes its own
    ''' terminator (comma, To or sentinel), which is how For bounds and comma-separated statement
    ''' arguments are split. At least one argument is always returned.
    ''' </summary>
    Private Function ParseArguments(tokens As String(), ByRef index As Integer, Optional argKind As ArgumentKind = ArgumentKind.Scalar, Optional nestLevel As Integer = 0) As List(Of VBArgument)
        Dim arguments As New List(Of VBArgument)

        Do
            'Parse the next argument.
            Dim arg As VBArgument = ParseArgument(tokens, index, argKind, nestLevel)

            arguments.Add(arg)
        Loop While index < tokens.Length
        Return arguments
    End Function

    'Parses the left and right side of an assignment.
    Private Function ParseAssignment(tokens As String(), ByRef index As Integer, ByRef argKind As ArgumentKind) As List(Of VBArgument)
        ' argKind is ByRef: the caller reads back Object when the assignment should become a Set.
        ' Several checks below reparse the target from startIndex in object mode.
        Dim startIndex As Integer = index
        ' nestLevel -1 makes "=" end the target, so index ends up just past "=".
        Dim lhs As VBArgument = ParseArgument(tokens, index, argKind, -1)
        If argKind = ArgumentKind.Scalar Then
            Dim lhsSymbol = lhs.GetRightmostOperand.Symbol
            lhsSymbol.EvalTypeSymbol(_projectItem)
            ' A StdPicture target is always assigned as an object.
            If lhsSymbol.IsStdPicture(True) Then
                argKind = ArgumentKind.Object
            ElseIf lhsSymbol.Name = "Handle" AndAlso Array.IndexOf(tokens, "Handle") < index - 2 Then
                Dim lhs2 = ParseArgument(tokens, startIndex, ArgumentKind.Object, -1)
                If lhs2.GetRightmostOperand.Symbol.IsStdPicture(True) Then
                    argKind = ArgumentKind.Object
                    lhs = lhs2
                End If
            ElseIf IsAnyOf(tokens(index), "Nothing", "Me") AndAlso index = tokens.Length - 2 OrElse IsAnyOf(tokens(index), "New", "CreateObject") Then
                lhs = ParseArgument(tokens, startIndex, ArgumentKind.Object, -1)
                argKind = ArgumentKind.Object
            Else
                If lhsSymbol.Parent IsNot Nothing AndAlso TypeOf lhsSymbol.Parent.Value Is Type AndAlso
                    IsAnyOf(DirectCast(lhsSymbol.Parent.Value, Type).Name, "VB6Node", "VB6ColumnHeader", "VB6ListItem", "VB6ListSubItem", "VB6ComboItem", "VB6Panel", "VB6Tab", "VB6Button") Then
                    ' The target belongs to one of the listed item classes. The value is parsed on
                    ' a copy of index, and if it comes from the same class the assignment becomes
                    ' an object one.
                    Dim tmpIndex As Integer = index
                    Dim rhsSymbol As VBSymbol = ParseArgument(tokens, tmpIndex, argKind, 0).GetRightmostOperand.Symbol
                    If rhsSymbol.Parent IsNot Nothing AndAlso TypeOf rhsSymbol.Parent.Value Is Type AndAlso
                        DirectCast(rhsSymbol.Parent.Value, Type).Name = DirectCast(lhsSymbol.Parent.Value, Type).Name Then
                        argKind = ArgumentKind.Object
                        lhs = ParseArgument(tokens, startIndex, argKind, -1)
                    End If
                ElseIf lhsSymbol.Kind = SymbolKind.[Property] AndAlso lhsSymbol.IsDefaultMember AndAlso lhsSymbol.ParametersCount = 0 _
                AndAlso index >= 2 AndAlso Not EqualStrings(lhsSymbol.Name, tokens(index - 2)) Then
                    Dim lhs2 = ParseArgument(tokens, startIndex, ArgumentKind.Object, -1)
                    Dim tmpIndex As Integer = index
                    Dim rhs2 = ParseArgument(tokens, tmpIndex, argKind, 0)
                    If Not rhs2.GetRightmostOperand.Symbol.IsScalar Then
                        If lhsSymbol.TestModifiers(SymbolModifiers.ReadOnly) Then
                            argKind = ArgumentKind.Object
                            lhs = lhs2
                        Else
                            Dim propSymbol As VBSymbol = lhs2.GetRightmostOperand.Symbol
                            If propSymbol IsNot Nothing Then
                                Dim propData As VBPropertyData = propSymbol.GetPropertyData
                                If propData IsNot Nothing AndAlso Not ParseHelpers.IsScalarVB6Type(propData.Symbol.TypeName) AndAlso propData.SetSymbol Is Nothing AndAlso propData.LetSymbol IsNot Nothing Then
                                    argKind = ArgumentKind.Object
                                    lhs = lhs2
                                ElseIf propData IsNot Nothing AndAlso propData.LetSymbol IsNot Nothing AndAlso Not ParseHelpers.IsScalarVB6Type(propData.LetSymbol.LastParameter.TypeName) Then
                                    argKind = ArgumentKind.Object
                                    lhs = lhs2
                                ElseIf propSymbol.MustPreserveAssignmentKind Then
                                    argKind = ArgumentKind.Object
                                    lhs = lhs2
                                End If
                            End If
                        End If
                    End If
                ElseIf lhsSymbol.Kind = SymbolKind.[Property] AndAlso lhsSymbol.IsObject Then
                    Dim tmpIndex As Integer = index
                    Dim rhs2 = ParseArgument(tokens, tmpIndex, argKind, 0)
                    Dim rhsSymbol As VBSymbol = rhs2.GetRightmostOperand.Symbol
                    If rhsSymbol IsNot Nothing AndAlso rhsSymbol.Kind = SymbolKind.[Property] AndAlso rhsSymbol.IsDefaultMember AndAlso
                        rhsSymbol.ParametersCount = 0 AndAlso tokens.Length > 2 AndAlso Not EqualStrings(rhsSymbol.Name, tokens(tokens.Length - 2)) Then
                        Dim propData As VBPropertyData = lhsSymbol.GetPropertyData
                        If propData IsNot Nothing AndAlso Not ParseHelpers.IsScalarVB6Type(propData.Symbol.TypeName) AndAlso propData.SetSymbol Is Nothing Then
                            argKind = ArgumentKind.Object
                            lhs = ParseArgument(tokens, startIndex, argKind, -1)
                        End If
                    End If
                End If
            End If
        End If
        ' The value is parsed after any reparsing of the target, using the final argKind.
        Dim rhs As VBArgument = ParseArgument(tokens, index, argKind, 0)
        Dim args As New List(Of VBArgument) From {
            lhs, rhs
        }

        Dim lhsRightmostOperand = lhs.GetRightmostOperand
        Dim lhsRightmostSymbol = lhsRightmostOperand.Symbol
        ' The current procedure is recorded on the assigned symbol, except when an array is
        ' assigned through an index.
        If Not lhsRightmostSymbol.IsArray OrElse lhsRightmostOperand.Operands.Count = 0 Then
            lhsRightmostSymbol.AddReferencedSymbol(_projectItem.PeekSymbol)
        End If
        Return args
    End Function

    ''' <summary>
    ''' Parses ReDim lists. Each array becomes an Empty node with two operands: the array expression
    ''' and a bounds node that holds lower/upper pairs. With Option Base 0, ReDim a(5, 1 To 3) gives
    ''' bounds 0, 5, 1, 3.
    ''' </summary>
    Private Function ParseIndices(tokens As String(), ByRef index As Integer) As List(Of VBArgument)
        Dim indices As New List(Of VBArgument)

        ' Steps back one so that the increment at the top of each pass lands on the first token,
        ' and on later passes steps over the comma between arrays.
        index -= 1
        Do
            Dim argElem As New VBArgument(VBSymbols.EmptySymbol, ArgumentKind.Scalar)
            indices.Add(argElem)
            index += 1

            'Parse ReDim preserve name(x [To y], z [To t], ...) Or ReDim name(a [To b] ...).
            Dim definedArg As VBArgument = ParseArgument(tokens, index, ArgumentKind.ReDim)
            argElem.Operands.Add(definedArg)

            Dim boundsElem As New VBArgument(VBSymbols.EmptySymbol, ArgumentKind.Scalar)
            argElem.Operands.Add(boundsElem)

            'Parse each index: a [To b].
            Dim argSymbol As VBSymbol
            Dim rhs As VBArgument
            Do
                rhs = ParseArgument(tokens, index)
                ' A To terminator means the expression just parsed was the lower bound; otherwise
                ' the lower bound is the Option Base literal.
                If EqualStrings(tokens(index - 1), "to") Then
                    boundsElem.Operands.Add(rhs)
                    boundsElem.Operands.Add(ParseArgument(tokens, index))
                Else
                    argSymbol = New VBSymbol(_projectItem.OptionBase, SymbolKind.Literal, Nothing, Types.Integer)
                    boundsElem.Operands.Add(New VBArgument(argSymbol, ArgumentKind.Scalar))
                    boundsElem.Operands.Add(rhs)
                End If
            Loop While tokens(index - 1) <> ")" 'Loop until we get to next ")".

            'Store the rank of arrays whose rank is unknown.
            Dim argSymbol2 As VBSymbol = definedArg.GetRightmostOperand.Symbol
            ' An array of unknown rank stores half the bound count as its rank, for example 2 for
            ' four bounds.
            If argSymbol2.IsArrayWithUnknownRank Then
                argSymbol2.Value = boundsElem.Operands.Count / 2
            End If

            ' Skips to the comma, colon or end that follows this array, so a comma starts the next
            ' array.
            index = ParseHelpers.FindToken(tokens, index, New String() {String.Empty, ",", ":"})
        Loop While index < tokens.Length AndAlso tokens(index) = ","
        Return indices
    End Function

    'Handles Open pathname For Mode [Access] [LockingType] As [#]filenumber.
    Private Function ParseOpenStatement(tokens As String(), ByRef index As Integer) As List(Of VBArgument)
        Dim args As New List(Of VBArgument) From {
            ParseArgument(tokens, index)
        }
        ' The path expression ended by consuming For, so index is moved back onto it.
        index -= 1

        Dim token As String = "Random"
        If EqualStrings(tokens(index), "for") Then
            token = tokens(index + 1)
            index += 2
        End If
        args.Add(New VBArgument(New VBSymbol(token, SymbolKind.Literal, token, Types.[String]), ArgumentKind.Scalar))

        'Generate the default Access mode argument.
        token = "Default"
        If EqualStrings(tokens(index), "Access") Then
            token = tokens(index + 1)
            index += 2
            ' Read followed by Write becomes ReadWrite. Lock Read Write similarly gives
            ' LockReadWrite.
            If EqualStrings(token, "Read") AndAlso EqualStrings(tokens(index), "Write") Then
                token &= "Write"
                index += 1
            End If
        End If
        args.Add(New VBArgument(New VBSymbol(token, SymbolKind.Literal, token, Types.[String]), ArgumentKind.Scalar))

        'Generate the default locking arg.
        token = "Default"
        ' Shared does not advance index; the increment after the As check consumes it, and the
        ' second As check then skips the real As.
        If EqualStrings(tokens(index), "Shared") Then
            token = "Shared"
        ElseIf EqualStrings(tokens(index), "lock") Then
            token = "Lock" + tokens(index + 1)
            index += 2
            If EqualStrings(tokens(index), "Write") Then
                token &= "Write"
                index += 1
            End If
        End If
        args.Add(New VBArgument(New VBSymbol(token, SymbolKind.Literal, token, Types.[String]), ArgumentKind.Scalar))

        'Parse as
        If Not EqualStrings(tokens(index), "as") Then
            If VB6SpecialMethods.ConditionalBreak(0) Then
                Debugger.Break()
            End If
        End If
        index += 1

        'Avoid parsing string concatenation subexpressions that can contain an As operator.
        For i As Integer = tokens.Length - 2 To index Step -1
            If EqualStrings(tokens(i), "Len") AndAlso tokens(i + 1) = "=" Then
                'Use a place holder with a compatible dependency level with concatenation operator.
                tokens(i) = "step"
                Exit For
            End If
        Next

        If EqualStrings(tokens(index), "as") Then index += 1
        args.Add(ParseArgument(tokens, index))

        If EqualStrings(tokens(index - 1), "step") Then
            index += 1
            args.Add(ParseArgument(tokens, index))
        Else
            args.Add(New VBArgument(New VBSymbol("-1", SymbolKind.Literal, -1, Types.Integer), ArgumentKind.Scalar))
        End If
        Return args
    End Function

    ''' <summary>
    ''' Any exception except UserCanceledException is caught, so one failing statement does not stop
    ''' the rest of the item. That statement gets none of the arguments normally added at the end of
    ''' ParseStatementCore.
    ''' </summary>
    Private Sub ParseStatement(statements As List(Of VBStatement), ByRef statIndex As Integer)
        Try
            ParseStatementCore(statements, statIndex)
        Catch ex As UserCanceledException
            Throw
        Catch ex As Exception
            If VB6SpecialMethods.ConditionalBreak(2) Then
                Debugger.Break()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the statement keyword, builds argument trees, and updates the symbol stack,
    ''' With stack and procedure information. Every parsed argument is appended to the statement
    ''' once, at the end. The code-block stack is then updated for every statement.
    ''' </summary>
    Private Sub ParseStatementCore(statements As List(Of VBStatement), ByRef statIndex As Integer)
        Dim statement As VBStatement = statements(statIndex)
        Dim parentSymbol As VBSymbol = _projectItem.PeekSymbol()
        Dim definedSymbol As VBSymbol = Nothing
        If statement.HasSymbols Then definedSymbol = statement.Symbols(0)
        Dim tokens As String() = statement.GetArgumentTokens(False)
        Dim index As Integer = 0
        Dim parsedArg As VBArgument = Nothing
        Dim parsedArgs As List(Of VBArgument) = Nothing

        'Parse arguments and create symbols here.
        Select Case statement.Keyword
            Case "pragma§"
                ProcessPragma(statement.CodeText, parentSymbol)
            Case "implements"
                Dim interfName As String = statement.ArgumentText
                Dim intfSymbol As VBSymbol = _projectItem.FindSymbol(interfName, Nothing, True, Nothing, "")
                If intfSymbol IsNot Nothing Then
                    MarkAsReferenced(intfSymbol)
                    'Render the implemented class of the project as an interface too.
                    Dim projItem As VBProjectItem = intfSymbol.GetProjectItem
                    ' A project class used with Implements is rendered both as a class and as an
                    ' interface.
                    If projItem IsNot Nothing AndAlso projItem.RenderMode = ClassRenderMode.Class Then
                        projItem.RenderMode = ClassRenderMode.ClassAndInterface
                    End If
                End If
            Case "enum", "type"
                ' Enum and Type blocks are pushed so their members resolve inside them; the
                ' matching End pops them.
                _projectItem.PushSymbol(definedSymbol, False)
            Case "sub", "function", "property get", "property let", "property set"
                'Link-in the arguments and returned datatype if any.
                For Each argSymbol As VBSymbol In statement.Symbols
                    MarkAsReferenced(argSymbol.EvalTypeSymbol(_projectItem))
                    ' An optional parameter whose default is an identifier references that
                    ' constant.
                    If argSymbol.IsOptionalParameter AndAlso argSymbol.Value IsNot Nothing AndAlso ParseHelpers.IsIdentifierName(argSymbol.Value.ToString) Then
                        Dim defaultSymbol As VBSymbol = _projectItem.FindSymbol(argSymbol.Value.ToString, Nothing, False, Nothing, "")
                        If defaultSymbol IsNot Nothing Then MarkAsReferenced(defaultSymbol)
                    End If
                Next

                If IsAnyOf(statement.Keyword, "function", "property get") Then
                    'Attempt to determine the array bounds from their pragma or initialization value for arrays that have no ReDim statement in this code.
                    definedSymbol.ProcessArrayBoundsPragma()

                    'Add a reference to the return type symbol.
                    Dim returnSymbol As VBSymbol = _projectItem.FindSymbol(definedSymbol.TypeName, Nothing, True, Nothing, "")
                    If returnSymbol IsNot Nothing Then MarkAsReferenced(returnSymbol)
                End If

                'Associate withevent sub with its source control.
                If definedSymbol.IsMethod AndAlso definedSymbol.Name.ContainsChar("_"c) Then
                    Dim eventName As String = Nothing
                    Dim sourceName As String = _projectItem.FindEventSourceName(definedSymbol, eventName, False)
                    If sourceName IsNot Nothing Then
                        Dim eventSymbol As VBSymbol = _projectItem.WithEventsSymbols(sourceName)
                        If eventSymbol IsNot Nothing Then MarkAsReferenced(eventSymbol)
                    End If
                End If

                'Set the array bounds of array parameters and locals.
                Dim argArrays As New List(Of VBSymbol)
                For Each argSymbol As VBSymbol In definedSymbol.Symbols
                    If argSymbol.IsArray Then
                        If argSymbol.Kind = SymbolKind.Parameter AndAlso Not argSymbol.TestModifiers(SymbolModifiers.ParamArray) Then
                            argSymbol.ProcessArrayBoundsPragma()
                        ElseIf argSymbol.TestModifiers(SymbolModifiers.ImplicitlyDeclared) Then
                            Dim publicSymbol As VBSymbol = _project.FindPublicSymbol(argSymbol.Name)
                            If publicSymbol IsNot Nothing AndAlso publicSymbol.IsArray Then
                                argArrays.Add(argSymbol)
                                If publicSymbol.IsArrayWithUnknownRank Then
                                    publicSymbol.Value = argSymbol.Value
                                End If
                            Else
                                argSymbol.ProcessArrayBoundsPragma()
                            End If
                        End If
                    End If
                Next
                'Remove the implicit array symbols that refer to public arrays.
                For Each implicitArraySymbol As VBSymbol In argArrays
                    definedSymbol.Symbols.Remove(implicitArraySymbol)
                Next

                If EndsWithAnyOf(definedSymbol.NetName, "_initialize_vb6") Then
                    ' Remembers the statement after an _initialize_vb6 procedure header.
                    _projectItem.InitializeStatementIndex = statIndex + 1
                End If

                ' Pushed last, so the procedure's body statements resolve inside it until End pops
                ' it.
                _projectItem.PushSymbol(definedSymbol, False)
            Case "end sub", "end function", "end property", "end enum", "end type"
                ' Pops whatever was pushed last, so procedure and Enum/Type blocks must be
                ' balanced.
                _projectItem.PopSymbol()
            Case "public", "private", "dim", "static"
                For Each objSymbol As VBSymbol In statement.Symbols
                    ' Also converts each declared array's bound texts into parsed trees.
                    ConvertSymbolIndices(objSymbol)

                    'Attempt to determine the array bounds from their pragma or initialization value for arrays that have no ReDim statement in this code.
                    objSymbol.ProcessArrayBoundsPragma()
                    If objSymbol.IsArray AndAlso objSymbol.IsFixedString Then objSymbol.SetModifiers(SymbolModifiers.UseVB6FixedStringNN)
                Next
            Case "enumitem§"
                ' Enum items without an explicit value get no argument.
                If definedSymbol.Value Is Nothing OrElse definedSymbol.Value.ToString.Length <= 0 Then Exit Select
                Dim exprTokens As String() = ParseHelpers.GetTokens(definedSymbol.Value.ToString(), False)
                Dim exprIndex As Integer = 0
                Dim exprArg As VBArgument = ParseArgument(exprTokens, exprIndex)
                statement.Arguments.Add(exprArg)
            Case "typeitem§"
                ConvertSymbolIndices(definedSymbol)
                If definedSymbol.IsArray Then
                    'Attempt to determine the bounds from their pragma or initialization value for arrays that have no ReDim statement in this code.
                    definedSymbol.ProcessArrayBoundsPragma()
                ElseIf definedSymbol.IsFixedString AndAlso definedSymbol.GetBooleanPragma("usesystemstring", False) Then
                    definedSymbol.SetModifiers(SymbolModifiers.UseSystemString)
                End If
            Case "redim", "redim preserve"
                parsedArgs = ParseIndices(tokens, index)
            Case "const", "const§"
                'We need to convert each const expr separately, because its expr type depends on its symbol decl type.
                For Each argSymbol As VBSymbol In statement.Symbols
                    ' Each constant's value text is tokenised and parsed on its own.
                    Dim exprTokens As String() = ParseHelpers.GetTokens(argSymbol.Value.ToString(), False)
                    Dim exprIndex As Integer = 0
                    Dim exprArg As VBArgument = ParseArgument(exprTokens, exprIndex)
                    statement.Arguments.Add(exprArg)
                Next
            Case "select case", "while", "do while", "do until", "loop while", "loop until"
                parsedArg = ParseArgument(tokens, index)
            Case "call"
                parsedArg = ParseArgument(tokens, index)
                CheckErrRaise(statement.Text)
            Case "call§"
                Dim callTokens As String() = statement.GetTokens(True)
                ' Print #f, with nothing after the comma gets an empty string appended, so it
                ' parses as a complete call.
                If IsAnyOf(callTokens(0), "Print") AndAlso callTokens.Length = 5 AndAlso Regex.IsMatch(statement.CodeText, "^Print\s*#\w+,\s*$", RegexOptions.IgnoreCase) Then
                    'Ensure Print #file, is a valid call.
                    callTokens = ParseHelpers.GetTokens(statement.CodeText + " """"", True)
                End If
                ' Method a, b becomes Method(a, b): the first space token is replaced with "(" and
                ' ")" is appended, so the call parses like a function call.
                Dim tokenIndex As Integer = ParseHelpers.FindToken(callTokens, 0, New String() {" "})
                If tokenIndex > 0 Then
                    'Convert the call to the form Method(args).
                    callTokens(tokenIndex) = "("
                    tokens = ParseHelpers.GetTokens(String.Join(String.Empty, callTokens) + ")", False)
                    index = 0
                End If
                parsedArg = ParseArgument(tokens, index, ArgumentKind.Object)
                CheckErrRaise(statement.Text)
            Case "event"
                'Check whether the event uses a delegate of the VB6 library.
                If _projectItem.GenerateEventDispatchers() Then
                    Dim isVB6EventDelegate As Boolean = False
                    Dim delegateName As String = Nothing
                    _projectItem.GetEventDelegateName(definedSymbol, True, isVB6EventDelegate, delegateName)
                    If isVB6EventDelegate Then
                        _projectItem.UsesVB6LibraryDelegates = True
                    End If
                End If
            Case "raiseevent"
                parsedArg = ParseArgument(tokens, index, ArgumentKind.RaiseEvent)
            Case "if§", "if", "elseif"
                parsedArg = ParseArgument(tokens, index)
            Case "on error"
                Dim m As Match = Regex.Match(statement.CodeText, "^\s*On\s+(Local\s+)?Error\s+(?<key>\S+)\s+(?<label>\S+)\s*$", RegexOptions.IgnoreCase)
                Dim errKeyword As String = m.Groups("key").Value
                Dim errTarget As String = m.Groups("label").Value
                Dim procInfo As VBProcedure = _projectItem.GetProcInfo(parentSymbol)

                ' Resume Next sets the procedure's flag. Inside a code block, or in a procedure
                ' with GoTos, try/catch can no longer be used.
                If IsAnyOf(errKeyword, "resume") Then
                    'Handle the On Error Resume Next statement.
                    procInfo.HasOnErrorResumeNext = True
                    If _projectItem.CodeBlockStack.Count > 0 OrElse procInfo.HasGotos Then procInfo.CanUseTryCatch = False
                ElseIf IsAnyOf(errTarget, "0", "-1") Then
                    'On Error GoTo 0
                    Dim nextKeyword As String = statements(_projectItem.FindNextExecutableStatementIndex(statIndex, _projectItem.InsideSingleLineIf, False, False)).Keyword
                    If Regex.IsMatch(nextKeyword, "^(exit|end)\s+(sub|function|property)$") Then
                        'The statement is meaningless right before the end of the procedure.
                        statement.Keyword = "remarked§"
                    Else
                        procInfo.CanUseTryCatch = False
                    End If
                Else
                    ' The first On Error GoTo label becomes the handler. Any later one rules out
                    ' try/catch and marks its label referenced.
                    If String.IsNullOrEmpty(procInfo.OnErrorLabel) Then
                        procInfo.OnErrorLabel = errTarget
                    Else
                        procInfo.CanUseTryCatch = False
                        procInfo.GetLabelInfo(errTarget).IsReferenced = True
                    End If
                    If _projectItem.CodeBlockStack.Count > 0 OrElse procInfo.HasGotos Then procInfo.CanUseTryCatch = False
                End If
            Case "resume"
                Dim procInfo As VBProcedure = _projectItem.GetProcInfo(parentSymbol)
                procInfo.HasResumes = True

                'Resume
                'Resume Next
                'Resume label
                If tokens.Length > 1 AndAlso Not IsAnyOf(tokens(0), "Next", procInfo.OnErrorLabel) Then
                    'Register Resume label
                    procInfo.RegisterLabel(tokens(0), statement.Keyword)
                Else
                    procInfo.CanUseTryCatch = False
                End If
            Case "label§"
                'Add a label symbol to the custom label names collection.
                Dim labelName As String = statement.GetLabelName()
                _projectItem.GetProcInfo(parentSymbol).AddLabel(labelName, statIndex, _projectItem)
            Case "goto", "gosub"
                _projectItem.GetProcInfo(parentSymbol).RegisterLabel(tokens(0), statement.Keyword)
            Case "on goto", "on gosub"
                'Link each jump to the label
                Dim labelSymb As VBSymbol
                parsedArgs = New List(Of VBArgument) From {
                     ParseArgument(tokens, index)
                }
                Dim proc As VBProcedure = _projectItem.GetProcInfo(parentSymbol)
                ' After the selector expression, every second token is a label (commas skipped).
                ' Each label is kept as an Enum-kind symbol operand and registered as a jump
                ' target.
                For i As Integer = index To tokens.Length - 1 Step 2
                    labelSymb = New VBSymbol(tokens(i), SymbolKind.[Enum])
                    parsedArgs.Add(New VBArgument(labelSymb, ArgumentKind.Scalar))
                    proc.RegisterLabel(tokens(i), statement.Keyword)
                Next
            Case "for"
                ' The loop variable assignment is parsed first. The To bound and any Step value
                ' follow as separate arguments.
                parsedArgs = ParseAssignment(tokens, index, ArgumentKind.Scalar)
                parsedArgs.AddRange(ParseArguments(tokens, index))
            Case "for each"
                parsedArgs = ParseArguments(tokens, index, ArgumentKind.Object)
            Case "with"
                parsedArg = ParseArgument(tokens, index, ArgumentKind.Object)
                ' Pushed so that leading-dot members inside the block bind to this expression; End
                ' With pops it.
                _projectItem.WithStack.Push(parsedArg)
            Case "end with"
                _projectItem.WithStack.Pop()
            Case "let§", "let", "lset", "rset"
                Dim argKind As ArgumentKind = ArgumentKind.Scalar
                parsedArgs = ParseAssignment(tokens, index, argKind)
                ' An object assignment becomes a Set statement, and its target is flagged
                ' CanContainObject.
                If argKind = ArgumentKind.Object Then
                    statement.Keyword = "set"
                    parsedArgs(0).GetRightmostOperand.Symbol.SetModifiers(SymbolModifiers.CanContainObject)
                End If
                Dim lhs As VBArgument = parsedArgs(0).GetRightmostOperand
                Dim rhs As VBArgument = parsedArgs(1).GetRightmostOperand
                If Not rhs.SymbolIsArray OrElse Not lhs.SymbolIsArray Then Exit Select
                Dim lhsSym As VBSymbol = lhs.Symbol
                Dim rhsSym As VBSymbol = rhs.Symbol
                Dim lhsRank As Integer = lhsSym.GetArrayRankPragma
                Dim rhsRank As Integer = rhsSym.GetArrayRankPragma
                'Copy the array rank of symbol rhs to lhs if unknown.
                If lhsRank = 0 AndAlso rhsRank > 1 Then
                    lhsSym.SetArrayRank(rhsRank)
                ElseIf lhsRank > 1 AndAlso rhsRank = 0 Then
                    rhsSym.SetArrayRank(lhsRank)
                End If
            Case "set"
                parsedArgs = ParseAssignment(tokens, index, ArgumentKind.Object)
                parsedArgs(0).GetRightmostOperand.Symbol.SetModifiers(SymbolModifiers.CanContainObject)
            Case "open"
                parsedArgs = ParseOpenStatement(tokens, index)
            Case "close", "width", "erase", "sendkeys", "input", "line input"
                parsedArgs = ParseArguments(tokens, index)
            Case "error"
                If statement.CodeText.ToLower.Contains("error.clear") Then Exit Select
                parsedArgs = ParseArguments(tokens, index)
            Case "name"
                parsedArgs = ParseArguments(tokens, index)
                _projectItem.RequiresVBAlias = True
            Case "lock", "unlock"
                parsedArgs = ParseArguments(tokens, index)
                ' When the record range starts with To, as in Lock #1, To 5, the missing start
                ' becomes literal 1.
                If parsedArgs.Count <> 3 OrElse parsedArgs(1).Symbol IsNot VBSymbols.MissingValueSymbol Then Exit Select
                parsedArgs(1).Symbol = New VBSymbol("1", SymbolKind.Literal, 1, Types.Integer)
            Case "get", "put"
                'Parse the statement as a call and mark the record type as used by Get/Put.
                tokens = ParseHelpers.GetTokens(OutputCode.FormatCode("§0(§1)", statement.Keyword, statement.ArgumentText), False)
                parsedArgs = ParseArguments(tokens, index)
                If parsedArgs.Count <= 0 OrElse parsedArgs(0).Operands.Count < 2 OrElse parsedArgs(0).Operands(1).Symbol Is Nothing Then Exit Select
                Dim udtSymbol As VBSymbol = parsedArgs(0).Operands(1).GetRightmostOperand.Symbol.TypeSymbol
                If udtSymbol Is Nothing OrElse udtSymbol.Kind <> SymbolKind.Type Then Exit Select
                udtSymbol.SetTypeGetPutSupport()
            Case "load", "unload"
                parsedArgs = ParseArguments(tokens, index, ArgumentKind.Object)
            Case "case"
                parsedArgs = New List(Of VBArgument)

                'Skip the comparison operators and parse each Case expression.
                Do
                    ' Is and comparison operators before each Case expression are skipped, and
                    ' only the compared value is parsed.
                    Do While IsAnyOf(tokens(index), "Is", "=", "<>", "<", "<=", ">", ">=")
                        index += 1
                    Loop
                    Dim caseArg As VBArgument = ParseArgument(tokens, index)
                    parsedArgs.Add(caseArg)
                Loop While index <= tokens.Length - 1 AndAlso Not IsAnyOf(tokens(index), String.Empty, ": ")
            Case Else
                'Do Nothing
        End Select

        If parsedArg IsNot Nothing Then
            statement.Arguments.Add(parsedArg)
        ElseIf parsedArgs IsNot Nothing Then
            statement.Arguments.AddRange(parsedArgs)
        End If

        'Check if the current statement has code or flow control.
        _projectItem.UpdateCodeBlockStack(statements, statIndex, parentSymbol, True)
    End Sub

    'Parses a type name and returns it as a type argument. Used by TypeOf ... Is and New exprs.
    Private Function ParseTypeArgument(tokens As String(), ByRef index As Integer) As VBArgument
        Dim typeName As String = ParseHelpers.ParseTypeName(tokens, index)

        'Find named symbol.
        Dim symbol As VBSymbol = _projectItem.FindTypeSymbol(typeName, Nothing)
        MarkAsReferenced(symbol)

        Return New VBArgument(symbol, ArgumentKind.Scalar)
    End Function

    Private Sub ProcessPragma(code As String, context As VBSymbol)
        Dim pragma As VBPragma = _projectItem.ParsePragma(code, context, False)
        If pragma Is Nothing OrElse Not pragma.IsValid Then Return

        Select Case pragma.Name
            Case "adddisposabletype"
                _project.ProcessPragma(pragma, False, _projectItem)
            Case "bringtofront"
                ' The named child component is added to the item's foremost list; an unknown scope
                ' does nothing.
                Dim foremostComponent As VBComponent = _projectItem.Component.GetChildComponent(pragma.Scope, True)
                If foremostComponent Is Nothing Then Return
                _projectItem.ForemostComponents.Add(foremostComponent)
            Case "sendtoback"
                Dim backgroundComponent As VBComponent = _projectItem.Component.GetChildComponent(pragma.Scope, True)
                If backgroundComponent Is Nothing Then Return
                _projectItem.BackgroundComponents.Add(backgroundComponent)
            Case "insertstatement"
                Dim target As String = TranslateHelpers.Unquote(pragma.Text)
                ' Only text that belongs before the class header is appended to BeforeCode, one
                ' line at a time.
                If Not TranslateHelpers.IsBeforeClassHeaderCode(target) Then Return
                _projectItem.BeforeCode &= target + vbCrLf
            Case "arraybounds"
                If pragma.Scope = String.Empty OrElse pragma.Scope = "project:" Then Return
                Dim arraySymbol As VBSymbol = _projectItem.FindSymbol(pragma.Scope, _projectItem.PeekSymbol, False, Nothing, "")
                If arraySymbol Is Nothing OrElse Not arraySymbol.IsArray Then Return
                'Process an ArrayBounds pragma defined in a context different than the one we are examining.
                arraySymbol.ProcessArrayBoundsPragma()
            Case "addimports"
                'Pragma = "AddImports ""System.Data"", true
                Dim resolved As Boolean = CBool(pragma.Arguments(1))
                'Only process the import pragma now if global and resolved.
                If pragma.Scope = "project:" OrElse Not resolved Then
                    _project.ProcessPragma(pragma, False, Nothing)
                Else
                    Dim namespaceName As String = pragma.Arguments(0)
                    If Not _projectItem.ImportedNamespaces.ContainsKey(namespaceName) Then
                        _projectItem.ImportedNamespaces.Add(namespaceName, resolved)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Adds interfaces and modifiers based on the state gathered while parsing. Generated
    ''' interfaces, persistable, enumerable, data-source and bound classes, and push buttons each
    ''' add one interface. A Terminate handler or variables that need cleanup make the item
    ''' disposable; only classes also record IDisposable.
    ''' </summary>
    Private Sub UpdateInterfaceList()
        If _projectItem.GeneratesInterface() Then
            _projectItem.ImplementedInterfaces.Add(_projectItem.Name)
            _projectItem.Symbol.SetModifiers(SymbolModifiers.MissingAs)
            If _projectItem.RenderMode <> ClassRenderMode.Interface Then
                _projectItem.Symbol.SetModifiers(SymbolModifiers.UseClassSuffix)
            End If
        End If

        'Update the list of implemented interfaces.
        If _projectItem.Component.IsPersistable Then
            _projectItem.IsSerializable = True
            _projectItem.ImplementedInterfaces.Add("System.Runtime.Serialization.ISerializable")
        End If

        If _projectItem.NewEnumMember.Length > 0 Then
            _projectItem.ImplementedInterfaces.Add("System.Collections.IEnumerable")
        End If

        If _projectItem.Component.IsDataSourceClass Then
            _projectItem.ImplementedInterfaces.Add("IVB6DataSourceClass")
        End If

        If _projectItem.Component.IsSimpleBoundClass Then
            _projectItem.ImplementedInterfaces.Add("IVB6SimpleBoundClass")
        End If

        If _projectItem.RendersAsPushButtonControl Then
            _projectItem.ImplementedInterfaces.Add("System.Windows.Forms.IButtonControl")
        End If

        ' Make it implement IDisposable when you have to override Terminate()
        If _projectItem.SubTerminateName IsNot Nothing OrElse _projectItem.Symbol.RequiresVariablesCleanUp() Then
            _projectItem.Symbol.SetModifiers(SymbolModifiers.Disposable)
            If _projectItem.Kind = ProjectItemKind.Class Then
                _projectItem.ImplementsIDisposable = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' True after any directive expression in this item could not be evaluated at compile time.
    ''' </summary>
    Public ReadOnly Property InvalidCompileTimeExpression As Boolean
        Get
            Return _invalidCompileTimeExpression
        End Get
    End Property
End Class
