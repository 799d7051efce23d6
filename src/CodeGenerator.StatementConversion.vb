Imports System.Text.RegularExpressions
Imports VBLibrary

Partial Public Class CodeGenerator

#Region "Generate Code Methods"

    ''' <summary>
    ''' Converts the statement at the given index of a list of VB6 statements to VB.NET code.
    ''' </summary>
    ''' <param name="statements">The statements of the current project item.</param>
    ''' <param name="statIndex">The index of the statement to convert.</param>
    Private Sub ConvertStatementCore(statements As List(Of VBStatement), ByRef statIndex As Integer)
        Dim stat = statements(statIndex)
        Dim keyword = stat.Keyword
        Dim statText = stat.CodeText
        Dim delimiter = stat.Delimiter
        Dim newText As String
        Dim endCodeText As String = String.Empty
        ' A statement starts its line when it is the first statement in the list or when the one
        ' before it ended with a line break. A statement after a ":" separator is not first on its
        ' line, so PrefixIgnored can handle the two cases differently.
        Dim isFirstStatementOnLine = (statIndex <= 0 OrElse statements(statIndex - 1).Delimiter = vbCrLf)

        Dim currentSymbol As VBSymbol = _projectItem.PeekSymbol()
        Dim symbol As VBSymbol = Nothing

        If stat.HasSymbols Then
            ' symbol stays Nothing when the statement has no symbols. The branches below that read
            ' symbol (enum, type, sub, event, property) need those statements to carry one.
            symbol = stat.Symbols(0)
        End If

        newText = Nothing
        ' This rewrite must happen before keywordRenamed is computed below, so that the converted
        ' keyword is the one for "function" and the Select below takes the Sub/Function branch.
        If keyword = "property get" AndAlso symbol.TestModifiers(SymbolModifiers.Enumerator) Then
            ' VB6 sometimes renders Enumerator methods as Property Get, but they are generated as a Function.
            symbol.Kind = SymbolKind.Function
            keyword = "function"

        ElseIf keyword = "end property" AndAlso currentSymbol.TestModifiers(SymbolModifiers.Enumerator) Then
            ' Translate "End Property" to "End Function" for an Enumerator method.
            statText = "End Function"
            keyword = "end function"
        End If

        ' The trailing space lets keywordRenamed be placed directly in front of a name, as in "Dim
        ' x".
        Dim keywordRenamed As String = TranslateHelpers.ConvertKeyword(keyword) & " "

        Select Case keyword
            Case "pragma§"
                newText = ProcessPragma(stat.CodeText, currentSymbol)
                ' Leaving here skips everything below, including the code-block stack update.
                ' _ignoreNextStatement stays set, so the next statement's code is still held back.
                If _ignoreNextStatement Then Exit Sub

            ' "excluded§" and "implements" leave newText as Nothing, and a Nothing newText is
            ' never emitted below.
            Case "excluded§", "implements", "ignored§"

                If keyword = "ignored§" Then

                    ' Handle an "ignored§" statement, which occurs following a "#if" statement evaluating to "False"
                    ' and a preceding "#elseif" having a condition that evaluates to "True".
                    If statIndex > 0 AndAlso statements(statIndex - 1).Keyword <> "ignored§" Then
                        AppendWarning(VB6WarningID.IgnoredClauseConverted)
                    End If
                    newText = stat.CodeText

                End If

            Case "remarked§"
                newText = PrefixIgnored(stat.CodeTextSingleLine, isFirstStatementOnLine, False)

            Case "rem"
                ' This joins line continuations inside a comment. Each " _" plus line break
                ' becomes a new line that keeps its indentation and starts with its own
                ' apostrophe. For example, "' a _" followed by "    b" becomes "' a" and "    '
                ' b".
                newText = System.Text.RegularExpressions.Regex.Replace(stat.CodeText, "\s+_\s*\r\n(?<tabs>\s*)", vbCrLf + "${tabs}' ")
                If newText.StartsWith("'''", StringComparison.Ordinal) AndAlso currentSymbol.GetBooleanPragma("fixremarks", True) Then
                    newText = "'' " + newText.Substring(3)
                End If
                newText = OutputCode.UnescapeString(newText)
                ' In Uncomment mode one leading apostrophe is stripped, which turns the comment
                ' back into code.
                If _outputMode = MigrationMode.Uncomment AndAlso newText.StartsWithChar("'"c) Then newText = newText.Substring(1)

            Case "#const"
                newText = stat.CodeText
                Dim calculated As Boolean = False
                Dim value As String = VBArgument.EvaluateAndRender(symbol.Value.ToString(), _projectItem, ArgumentKind.CompilerDirective, calculated)
                ' When the value can be evaluated, the directive is rewritten with the computed
                ' value and a warning is recorded. Otherwise the original text is kept.
                If calculated Then
                    newText = OutputCode.FormatCode("#Const §0 = §1", symbol.NetName, value)
                    AppendWarning(VB6WarningID.NotImplemented, stat.CodeText)
                End If

            Case "#if", "#elseif"
                newText = stat.CodeText
                Dim calculated As Boolean = False
                Dim value As String = VBArgument.EvaluateAndRender(stat.ArgumentText, _projectItem, ArgumentKind.CompilerDirective, calculated)
                If calculated Then
                    newText = OutputCode.FormatCode("§0 §1 Then", TranslateHelpers.ConvertKeyword(keyword), value)
                    AppendWarning(VB6WarningID.NotImplemented, stat.ArgumentText)
                End If

            Case "label§"
                Dim labelName = stat.GetLabelName()
                Dim methodInfo As VBProcedure = _projectItem.GetProcInfo(currentSymbol)
                Dim labelInfo = methodInfo.GetLabelInfo(labelName)
                newText = ConvertLabel(labelName) + ":"
                ' If the label's code is moved to its own method, the label itself is not emitted.
                ' Output switches to the separate-method builder, and the builder in use is kept
                ' in _saveCodeBuilder. The "return" case tests these two builders to tell whether
                ' it is still inside that method.
                If labelInfo.MethodName.Length > 0 Then
                    ' Insert a separate method header to handle this label's parameters.
                    methodInfo.OpenLabel = labelInfo
                    _saveCodeBuilder = _codeBuilder
                    SetCodeBuilder(_separateMethodCodeBuilder, 1)
                    newText = OutputCode.FormatCode("Private Sub §0(§1)", labelInfo.MethodName, labelInfo.GetParametersText(Me))
                    If methodInfo.HasOnErrorResumeNext Then
                        newText += OutputCode.FormatCode("§n§tOn Error Resume Next")
                    End If
                ElseIf _methodUsesTryCatch AndAlso EqualStrings(methodInfo.OnErrorLabel, labelName) Then
                    ' Replace the error handler label with "Catch".
                    newText = OutputCode.FormatCode("Catch ex As Exception§n")
                    ' The keyword becomes "catch" so that the unreachable-code logic and the
                    ' indentation tables below treat this as a Catch, not as a label.
                    keyword = "catch"
                End If
                ' A label or method header must end its own line, whatever delimiter followed it
                ' in the source.
                delimiter = vbCrLf

            Case "enum"

                Dim scopeName As String = symbol.ScopeText
                ' A Private enum is declared Friend.
                If symbol.Scope = SymbolScope.Private Then scopeName = VBSymbols.GetScopeText(SymbolScope.Friend)
                Dim customAttributes = GenerateCustomAttributes(symbol, False)
                Dim comCompatibilityAttribute = GenerateComCompatibilityAttribute(symbol, False, False)
                Dim vb6ObjectAttribute = GenerateVB6ObjectAttribute(symbol)
                Dim enumText As String = OutputCode.FormatCode("§0§1Enum §2", GenerateDescriptionText(symbol.Name), scopeName, symbol.NetName)
                newText = customAttributes + comCompatibilityAttribute + vb6ObjectAttribute + enumText
                ProcessCodeBlockStart(symbol, newText, delimiter)

            Case "enumitem§"
                newText = GenerateCustomAttributes(symbol, False) & TranslateHelpers.RenameEnum(symbol.NetName)
                If stat.Arguments.Count > 0 Then
                    newText &= " = " & ConvertExpression(stat.Arguments(0), ArgumentKind.Scalar)
                End If

            Case "end enum"

                newText = statText
                ProcessCodeBlockEnd(currentSymbol, "")

            Case "type"

                Dim scopeName As String = symbol.ScopeText
                If symbol.Scope = SymbolScope.Public AndAlso Not _project.RenderAsDll Then
                    ' In EXE projects, Public UDTs are declared with "Friend" to avoid compiler errors
                    ' about inconsistent accessibility.
                    scopeName = VBSymbols.GetScopeText(SymbolScope.Friend)
                ElseIf symbol.Scope = SymbolScope.Private Then
                    ' Declare Private UDTs as Friend to allow access from the entire project.
                    scopeName = VBSymbols.GetScopeText(SymbolScope.Friend)
                End If
                Dim typeName = ConvertSymbolType(symbol, True, False, True)
                Dim customAttributes = GenerateCustomAttributes(symbol, False)
                Dim comCompatibilityAttribute = GenerateComCompatibilityAttribute(symbol, False, False)
                Dim vb6ObjectAttribute = GenerateVB6ObjectAttribute(symbol)
                Dim defineType As String = OutputCode.FormatCode("§0§1Structure §2", GenerateDescriptionText(symbol.Name), scopeName, typeName)
                newText = customAttributes + comCompatibilityAttribute + vb6ObjectAttribute + defineType
                If symbol.IsDisposable() Then
                    newText &= OutputCode.FormatCode("§n§tImplements IDisposable")
                End If
                If symbol.IsUDTRequiringCloning(_projectItem) Then
                    newText += OutputCode.FormatCode("§n§tImplements ICloneable")
                End If
                If symbol.Kind = SymbolKind.Type AndAlso symbol.TestModifiers(SymbolModifiers.RequiresGetPutSupport) Then
                    ' Implement IVB6FileGetPut if the UDT is used in Get or Put statements.
                    newText += OutputCode.FormatCode("§n§tImplements §0", Types.IVB6FileGetPut.Name)
                End If
                ' Nothing is appended after the generated Structure header.
                delimiter = Nothing
                ProcessCodeBlockStart(symbol, newText, delimiter)

            Case "typeitem§"
                newText = GenerateCustomAttributes(symbol, False) & ConvertSymbol(symbol, "Public ")

            Case "end type"
                newText = GenerateUDTInitialization(currentSymbol) + "End Structure"
                ProcessCodeBlockEnd(currentSymbol, "")

            Case "declare sub", "declare function"
                newText = GenerateDeclare(stat)
                delimiter = Nothing

            Case "const", "const§"
                ' Scope is blank if declared locally in a method.
                newText = String.Empty
                For constIndex As Integer = 0 To stat.Symbols.Count - 1
                    Dim constSymbol As VBSymbol = stat.Symbols(constIndex)
                    If keyword = "const§" AndAlso _projectItem.GetProcInfo(currentSymbol).IsLocalVariableGenerated(constSymbol, True) Then
                        ' Do not emit a variable that has been inserted in the VBMethod.Generates property.
                    Else
                        PrepareConstForConversion(constSymbol)
                        ' The delimiter is appended to each constant here. It is then cleared
                        ' below so it is not appended a second time after the whole block.
                        Dim codeText = OutputCode.FormatCode("§0§1§2", symbol.ScopeText, ConvertSymbol(constSymbol, keywordRenamed), delimiter)
                        newText &= GetUnusedMemberWarning(constSymbol, codeText, False, MigrationMode.Off) + codeText
                    End If
                Next
                delimiter = Nothing

            Case "public", "private", "dim", "static"

                ' Scope is blank if declared locally in a method.
                newText = String.Empty
                ' Inside a Static method, every Dim is emitted as Static.
                If keyword = "dim" AndAlso currentSymbol.TestModifiers(SymbolModifiers.Static) Then
                    ' Process a "Dim" statement within a "Static" function.
                    keyword = "static"
                    keywordRenamed = "Static "
                End If
                For Each item As VBSymbol In stat.Symbols

                    Dim isLocalVar As Boolean = (item.Kind = SymbolKind.LocalVar)

                    If isLocalVar AndAlso _projectItem.GetProcInfo(currentSymbol).IsLocalVariableGenerated(item, True) Then
                        ' Do not emit a variable that has been inserted in the VBMethod.Generates property.
                        Continue For
                    End If

                    Dim scope As String
                    If IsAnyOf(keyword, "private", "public") Then
                        scope = item.ScopeText
                        If Not String.IsNullOrEmpty(scope) Then
                            ' The symbol's own scope replaces the statement keyword.
                            keywordRenamed = scope
                        End If
                    Else
                        scope = String.Empty
                    End If

                    item.EvalTypeSymbol(_projectItem)

                    statText = ConvertSymbol(item, keywordRenamed)
                    Dim defaultValue As String = String.Empty

                    ' Statics, structures, arrays, fixed-length strings, "As New" declarations and
                    ' VB6Variant declarations get no merged initial value here. A VB6Variant that
                    ' ends with no value is set to Empty below.
                    If keyword <> "static" AndAlso item.TypeSymbol.Kind <> SymbolKind.Type _
                        AndAlso Not item.IsArray() AndAlso Not item.TestModifiers(SymbolModifiers.UseVB6FixedStringNN) AndAlso Not statText.Contains(" As New") Then
                        ' The variable is not static, a structure, an array, a fixed-length string UDT member,
                        ' or already initialized by using the New keyword. Therefore, look for an initial value.

                        If IsAnyOf(keyword, "private", "public") AndAlso Not item.GetOption("DisableInitializeOptimization") Then

                            If _projectItem.InitializeStatementIndex >= 0 AndAlso Not _projectItem.RendersAsUserControl() Then
                                ' Find a constant assignment in the Initialize method that can be merged with this declaration.
                                defaultValue = FindConstantAssignment(_projectItem.InitializeStatementIndex, item, True)
                            End If

                            ' """""" is the source text of an empty string literal, "". The
                            ' comparison and the assignment both work on that literal text.
                            If defaultValue = String.Empty AndAlso item.GetDefaultValue(statText, False) = """""" Then
                                ' When the variable's default value is an empty string, initialize it explicitly with "".
                                defaultValue = """"""
                            End If

                        ElseIf keyword = "dim" Then
                            ' Search ahead for a constant assignment to merge with this "Dim" statement.
                            defaultValue = FindConstantAssignment(statIndex, item, True)
                            If defaultValue.Length = 0 Then defaultValue = item.GetDefaultValue(statText, True)
                            ' Every Dim local handled here is recorded as a generated variable of
                            ' its method.
                            _projectItem.GetProcInfo(currentSymbol).AddGeneratedVariable(item)
                        End If

                    End If

                    If defaultValue.Length = 0 AndAlso item.IsVB6Variant() AndAlso Not item.IsArray() Then
                        ' Initialize a VB6Variant to Empty.
                        defaultValue = Types.VB6Variant.Name + ".Empty"
                    End If

                    If keyword = "public" AndAlso _projectItem.GeneratesInterface() AndAlso item.TypeSymbol.Kind <> SymbolKind.Type Then
                        ' The project generates a COM interface and the variable is not a UDT type.  Render the variable
                        ' as a Property backed by a private "_InnerField" field, so that it implements the interface Property.
                        Dim match As Match = Regex.Match(statText, "^Public\s+(?<name>\S+)\s+As\s+(?<new>New\s+)?(?<type>\S+)$", RegexOptions.IgnoreCase)
                        Dim propertyName As String = match.Groups("name").Value
                        Dim propertyType As String = match.Groups("type").Value
                        OutputCode.AppendCode(_interfaceCode, "§tProperty §0() As §1§n", propertyName, propertyType)
                        Dim fieldName = propertyName + "_InnerField"
                        ' The default value goes onto the backing field, not onto the Property.
                        If defaultValue.Length > 0 Then defaultValue = " = " + defaultValue
                        statText = VBWarning.GetRemarkText(item, VB6WarningID.VariantBeingInitialized, 0, item.Name)
                        statText &= OutputCode.FormatCode("Private §0 As §1§4§nPublic Property §2() As §1" &
                                " Implements §3.§2§n§tGet§n", fieldName, propertyType, propertyName,
                                TranslateHelpers.RenameIfReserved(_projectItem.Name, False), defaultValue)
                        ' With "As New", the Get accessor creates the field's instance on first
                        ' access.
                        If match.Groups("new").Length > 0 Then
                            statText &= OutputCode.FormatCode("§tIf §0 Is Nothing Then §0 = New §1§n", fieldName, propertyType)
                        End If
                        statText &= OutputCode.FormatCode("§t§tReturn §0§n§tEnd Get§n§tSet(value As §1)§n§t§t§0 = value§n§tEnd Set§nEnd Property§n§n", fieldName, propertyType)
                    ElseIf defaultValue.Length > 0 Then
                        statText &= " = " + defaultValue
                    End If

                    ' Adds blank lines after the generated field-plus-Property block.
                    If statText.Contains("_InnerField") Then statText &= vbCrLf + vbCrLf

                    If keyword = "public" Then
                        ' Add a DispID attribute for Public variables.
                        statText = GenerateDispIdAttribute(item, False) + statText
                    End If
                    statText = GenerateHiddenAttribute(item) + statText
                    statText = GenerateCustomAttributes(item, False) + statText
                    ' Each declaration in a multi-variable statement goes on its own line.
                    If newText.Length > 0 Then newText &= vbCrLf
                    Dim warningText As String = GetUnusedMemberWarning(item, statText, False, MigrationMode.Off)
                    If _projectItem.InferredTypes.ContainsKey(item) Then
                        warningText &= VBWarning.GetRemarkText(Nothing, VB6WarningID.DefaultTypeInferred, 0, item.NetName)
                    End If
                    newText &= warningText & statText

                Next

            Case "redim", "redim preserve"

                newText = String.Empty
                For Each redimItem As VBArgument In stat.Arguments

                    ' The items of one ReDim statement are joined on a single line with ": ".
                    If newText.Length > 0 Then newText &= ": "

                    Dim leftmostOp As VBArgument = redimItem.Operands(0)
                    Dim rightmostOp As VBArgument = Nothing
                    Dim redimSymbol As VBSymbol = leftmostOp.GetRightmostOperand(rightmostOp).Symbol
                    Dim redimArgument As String = ConvertExpression(redimItem.Operands(0), ArgumentKind.ReDim)
                    Dim sourceItemsArray As VBArgument() = redimItem.Operands(1).Operands.ToArray()

                    If redimSymbol.IsArray() AndAlso Not redimSymbol.IsArrayRequiringInitialization(_projectItem, True) _
                        AndAlso Not redimSymbol.TestModifiers(SymbolModifiers.UseVB6Array) _
                        AndAlso Not (Not redimSymbol.IsArray() AndAlso redimSymbol.IsVB6Variant()) Then
                        ' Use the native "ReDim" statement if the array is a normal VB.NET array.
                        ' A VB6Variant is not considered an array in the sense used by the IsArray methods; but ReDim can modify 
                        ' its array contents.
                        Dim indicesText As String = ConvertIndices(redimSymbol, False, sourceItemsArray)
                        newText &= OutputCode.FormatCode("§0§1(§2)", keywordRenamed, redimArgument, indicesText)
                    Else
                        ' Arrays that cannot use the native ReDim are resized through the Redim6
                        ' or RedimPreserve6 helper. Those helpers receive the indices as
                        ' ConvertIndices renders them when its second argument is True.
                        Dim function_name As String = If(keyword = "redim", "Redim6", "RedimPreserve6")
                        Dim indicesText As String = ConvertIndices(redimSymbol, True, sourceItemsArray)
                        newText &= OutputCode.FormatCode("§0(§1, §2)", function_name, redimArgument, indicesText)
                    End If

                Next

            Case "event"
                Dim eventName = symbol.NetName
                newText = GenerateHiddenAttribute(symbol)
                If Not _projectItem.GenerateEventDispatchers() Then
                    ' Declare a regular event with its parameter list.
                    newText &= OutputCode.FormatCode("§0§1Event §2(§3)", symbol.ScopeText,
                        GetShadowsPrefix(eventName), eventName, ConvertSymbolList(symbol.Symbols, Nothing))
                Else
                    ' Declare the event with the delegate type used by the generated EventDispatcher.
                    Dim eventDelegate = _projectItem.GetEventDelegateName(symbol, True, False, Nothing)
                    newText &= OutputCode.FormatCode("§0§1Event §2 As §3", symbol.ScopeText,
                        GetShadowsPrefix(eventName), eventName, eventDelegate)
                End If

            Case "sub", "function"
                ' A Sub named Main in a module is made Public. It also gets the static constructor
                ' code and an <STAThread()> attribute, because Windows Forms needs a
                ' single-threaded apartment on the main thread.
                Dim isMain As Boolean = (symbol.Kind = SymbolKind.Sub AndAlso EqualStrings(symbol.Name, "Main") _
                     AndAlso _projectItem.Kind = ProjectItemKind.Module)
                If isMain Then
                    ' Set scope = Public if the method "Main" in a module is Private or Friend.
                    symbol.Scope = SymbolScope.Public
                End If
                Dim functionCode As String = String.Empty
                Dim scope As String = symbol.ScopeText
                Dim methodName As String = symbol.NetName
                Dim shadowsName As String = GetShadowsPrefix(methodName)
                If symbol.IsFunction() Then
                    Dim methodType = ConvertSymbolType(symbol, False, False, False)
                    functionCode = " As " & methodType
                ElseIf EndsWithAnyOf(methodName, "_initialize_vb6", "_terminate_vb6") Then
                    If _projectItem.HasDesigner OrElse _projectItem.Kind = ProjectItemKind.DataEnvironment Then
                        ' Render as "Protected Overrides Sub Class_Initialize()", since _initialize_vb6 and _terminate_vb6
                        ' methods override the base class.
                        scope = "Protected Overrides "
                        shadowsName = String.Empty
                    End If
                ElseIf _projectItem.Kind = ProjectItemKind.UserControl AndAlso IsAnyOf(symbol.Name, "UserControl_InitProperties", "UserControl_ReadProperties", "UserControl_WriteProperties") _
                    OrElse _projectItem.Kind = ProjectItemKind.UserDocument AndAlso IsAnyOf(symbol.Name, "UserDocument_InitProperties", "UserDocument_ReadProperties", "UserDocument_WriteProperties") Then
                    ' Override the base class methods.
                    scope = "Protected Overrides "
                    shadowsName = String.Empty
                    AppendWarning(VB6WarningID.AddOverridesManually)
                End If

                ' A default-property function becomes "Default ReadOnly Property ... Get". Its
                ' "End Function" is then turned into "End Get" and "End Property" in the "end
                ' sub"/"end function" case.
                If keyword = "function" AndAlso symbol.IsDefaultProperty() Then
                    ' For a default property, change the symbol kind to change "Public Function Value" to "Default ReadOnly Property Value"
                    symbol.Kind = SymbolKind.Property
                    symbol.SetModifiers(SymbolModifiers.ReadOnly)
                    CheckPropertyParameters(symbol, VB6WarningID.ReservedNetName, String.Empty, Nothing)
                    keywordRenamed = "Default ReadOnly Property "
                End If

                If keyword = "function" AndAlso _projectItem.InferredTypes.ContainsKey(symbol.GetReturnSymbol()) Then
                    AppendWarning(VB6WarningID.DefaultTypeInferred, symbol.Name)
                End If

                newText &= OutputCode.FormatCode("§0§1§2§3(§4)§5", scope, shadowsName, keywordRenamed, methodName, ConvertSymbolList(symbol.Parameters, Nothing), functionCode)
                GenerateWellKnownMember(symbol, newText)
                newText &= GenerateImplementsOrHandles(symbol, newText)
                newText = FixEventSignature(newText)
                ' A Property opens its Get block right after the header. The matching end is
                ' produced when the method ends.
                If symbol.Kind = SymbolKind.Property Then
                    newText &= OutputCode.FormatCode("§n§t§tGet")
                End If
                If isMain Then
                    newText = GetStaticConstructorCode(_projectItem) + OutputCode.FormatCode("§n§n<STAThread()>§n") + newText
                End If
                newText = GenerateDispIdAttribute(symbol, False) + GenerateHiddenAttribute(symbol) + newText
                ' Process a method preceded by a Description pragma comment.
                newText = GenerateCustomAttributes(symbol, False) + GenerateDescriptionText(symbol.Name) + newText
                ProcessCodeBlockStart(symbol, newText, delimiter)
                If EndsWithAnyOf(methodName, "_initialize_vb6") Then
                    ' This method corresponds with the VB6 Class_Initialize method.
                    If MethodCanBeIgnored(statIndex, False) Then
                        AppendWarning(VB6WarningID.RemovedInitialize, symbol.Name)
                        _currentBlockRemoveMode = symbol.GetEnumPragma("removeunusedmembers", MigrationMode.Off)
                    End If
                    _hasClassInitialize = (_currentBlockRemoveMode = MigrationMode.Off)
                ElseIf symbol.Name = _projectItem.SubTerminateName AndAlso MethodCanBeIgnored(statIndex, True) Then
                    AppendWarning(VB6WarningID.RemovedTerminate, _projectItem.SubTerminateName)
                End If
                newText &= GenerateFixOptionalParameter(symbol)
                FixedParamArrayAliasMethods(symbol, newText)

            Case "end sub", "end function"
                If keyword = "end function" AndAlso currentSymbol.IsDefaultProperty() Then
                    ' End generating a default property that was previously a function named Value.
                    statText = OutputCode.FormatCode("§tEnd Get§nEnd Property")
                End If
                ProcessCodeBlockEnd(currentSymbol, endCodeText)
                newText = statText

            Case "exit function", "exit property"
                ' Render "Exit Function" for methods and "Exit Property" otherwise, preceded by the method exit code if any.
                newText = "Exit " & If(currentSymbol.IsMethod(), currentSymbol.Kind.ToString(), "Property")
                ' Any method exit code runs first, on the same line and before the exit.
                If _methodExitCode.Length > 0 Then newText = _methodExitCode & ": " & newText

            Case "exit sub"
                ' Always render "Return", even at the end of a method.
                newText = "Return"
                If _methodExitCode.Length > 0 Then newText = _methodExitCode & ": " & newText

            Case "property get", "property let", "property set"
                ' Property accessors are written to a separate builder instead of being emitted
                ' here, so newText stays Nothing. The indent level saved here is restored, plus
                ' one, in the "end property" case.
                _saveCodeIndentLevel = _codeIndentLevel
                SetCodeBuilder(_propertyCodeBuilder, 1)
                delimiter = Nothing
                ProcessCodeBlockStart(symbol, newText, delimiter)
                If symbol.Kind = SymbolKind.PropertySet AndAlso _projectItem.Properties(symbol.Name).LetSymbol IsNot Nothing Then
                    ' Use a distinct label prefix if both Let and Set are defined.
                    _labelPrefix = "set_"
                End If

            Case "with"
                statText = ConvertExpression(stat.Arguments(0), ArgumentKind.Object)
                newText = "With " & statText
                _projectItem.WithStack.Push(stat.Arguments(0))
                ' If the expression starts with a period, combine with the previous level of nesting.
                If statText.StartsWithChar("."c) Then statText = _projectItem.WithTextStack.Peek() + statText
                _projectItem.WithTextStack.Push(statText)

            Case "end with"

                ' Both stacks must be popped together, matching the two pushes in the "with" case.
                _projectItem.WithStack.Pop()
                _projectItem.WithTextStack.Pop()
                newText = statText

            Case "goto"
                newText = "GoTo " & ConvertLabel(stat.ArgumentText)

            Case "gosub"
                Dim labelText = stat.ArgumentText
                Dim labelInfo = _projectItem.GetProcInfo(currentSymbol).GetLabelInfo(labelText)
                If labelInfo.MethodName.Length > 0 Then
                    ' Generate a method call to the method that contains this label's code.
                    newText = OutputCode.FormatCode("§0(§1)", labelInfo.MethodName, labelInfo.GetArgumentsText(Me))
                Else
                    newText = ConvertGosub(statIndex, ConvertLabel(labelText), True, Nothing)
                    delimiter = Nothing
                End If

            Case "on goto"
                newText = ConvertOnGosub(statIndex, False)
                delimiter = Nothing

            Case "on gosub"
                newText = ConvertOnGosub(statIndex, True)
                delimiter = Nothing

            Case "return"
                Dim methodInfo = _projectItem.GetProcInfo(currentSymbol)
                ' An open label method whose builder is still active means this Return ends that
                ' separate method.
                If methodInfo.OpenLabel IsNot Nothing AndAlso _codeBuilder IsNot _saveCodeBuilder Then
                    If _projectItem.CodeBlockStack.Count = 0 Then
                        ' Close the code block for the method that contains this label.
                        ProcessEndOfSeparateMethod(currentSymbol)
                    Else
                        ' Otherwise, if the method contains a code block, that code block must be closed first
                        ' so that generated code is properly nested before closing the method.
                        newText = "Return"
                    End If
                ElseIf methodInfo.HasGosubs Then
                    ' When the method uses GoSub, Return jumps to the shared return handler, which
                    ' carries the current label prefix.
                    newText = OutputCode.FormatCode("GoTo §0§1", _labelPrefix, ReturnHandlerName)
                Else
                    ' This should have been caught by the compiler.
                    AppendWarning(VB6WarningID.GosubCannotFindReturn)
                    newText = "Err.Raise(3)"
                End If

            Case "on error"
                ' For example, "On Error GoTo Handler" gives key "GoTo" and label "Handler". "On
                ' Error Resume Next" gives key "Resume" and label "Next". "On Local Error" is
                ' accepted too. Resume, Next, 0 and -1 are kept as they are, not treated as
                ' labels.
                Dim match As Match = Regex.Match(stat.CodeText, "\bOn\s+(Local\s+)?Error\s+(?<key>\S+)\s+(?<label>\S+)", RegexOptions.IgnoreCase)
                Dim errorKey As String = match.Groups("key").Value
                Dim errorLabel As String = match.Groups("label").Value
                If Not IsAnyOf(errorLabel, "resume", "next", "0", "-1") Then errorLabel = ConvertLabel(errorLabel)
                newText = OutputCode.FormatCode("On Error §0 §1", errorKey, errorLabel)
                If _methodUsesTryCatch Then
                    ' Replace "On Error Goto" with "Try".
                    newText = GeneratePendingLocalSymbols(currentSymbol, False) & "Try"
                    keyword = "try"
                End If

            Case "resume"
                Dim resumeLabel As String = Regex.Match(stat.CodeText, "\bResume\s+(?<label>\S+)", RegexOptions.IgnoreCase).Groups("label").Value
                ' A bare "Resume" gives an empty label, so nothing is appended after the keyword.
                If Not IsAnyOf(resumeLabel, "Next", String.Empty) Then resumeLabel = ConvertLabel(resumeLabel)
                If _methodUsesTryCatch Then
                    ' Replace "Resume" with "GoTo" inside Try/Catch.
                    newText = "GoTo"
                Else
                    newText = "Resume"
                End If
                If Not String.IsNullOrEmpty(resumeLabel) Then
                    newText &= " " & resumeLabel
                End If

            Case "let", "let§", "set"
                Dim lhsSymbol = stat.Arguments(0).Symbol
                Dim kind As ArgumentKind = If(keyword = "set", ArgumentKind.Object, ArgumentKind.Scalar)
                newText = ConvertAssignment(stat, kind, "§0 = §1")

                If Not TranslateHelpers.UsesSetDefaultMember(newText) Then

                    If lhsSymbol.TestModifiers(SymbolModifiers.ReturnVariable) AndAlso Not _insideSingleLineIf Then
                        ' The statement assigns a value to <method_name>, which must be processed in a special way.

                        Dim foundNonEmptyStatements As Boolean = False
                        ' Assigning to the method name just before Exit or End Function/Property
                        ' becomes "Return". The lazy pattern drops everything up to the first "=".
                        ' For example, "Foo = a = b" becomes "Return a = b".
                        Dim nextStatIndex = _projectItem.FindNextExecutableStatementIndex(statIndex, _insideSingleLineIf, True, foundNonEmptyStatements)
                        Dim nextKeyword As String = statements(nextStatIndex).Keyword
                        If IsAnyOf(nextKeyword, "exit function", "end function", "exit property", "end property") Then
                            ' Replace "MethodName = Expr" with "Return Expr" when it occurs at the end of the method.
                            newText = Regex.Replace(newText, "^.+?=\s*", "Return ")
                            If _methodExitCode.Length > 0 Then newText = _methodExitCode & ": " & newText
                            ' When a local variable is returned, the CloneArray6 copy is removed
                            ' and the variable is returned directly.
                            If stat.Arguments(1).Symbol.Kind = SymbolKind.LocalVar AndAlso newText.Contains("CloneArray6(") Then
                                newText = Regex.Replace(newText, "\bCloneArray6\((?<arg>.+?)\)\s*$", "${arg}")
                            End If
                            ' The following Exit statement is marked "excluded§", so it produces
                            ' no code after the new Return.
                            If Not foundNonEmptyStatements AndAlso nextKeyword.StartsWith("exit ", StringComparison.Ordinal) Then
                                statements(nextStatIndex).Keyword = "excluded§"
                            End If
                        End If

                    ElseIf keyword <> "set" Then
                        RefactorAssignment(newText, stat)
                    End If

                End If

                ' Search for string concatenation in a loop to use a StringBuilder instead of a String.
                If newText IsNot Nothing AndAlso lhsSymbol.TypeName = "String" _
                  AndAlso lhsSymbol.EvalAssumedTypeSymbol(_projectItem).FullName = "String" _
                  AndAlso Regex.IsMatch(newText, "^\s*(?<var>\w+)\s*(&=|\+=|=\s*\k<var>\s+[+&]\s+)") _
                  AndAlso (_projectItem.CodeBlockStack.Contains("next") OrElse _projectItem.CodeBlockStack.Contains("loop")) _
                  AndAlso Not _stringBuilderCandidates.Contains(lhsSymbol) Then
                    If Not lhsSymbol.GetTextPragma("settype", "String").Contains("AutoStringBuilder") Then
                        AppendWarning(VB6WarningID.StringBuilderCandidate, lhsSymbol.NetName)
                    End If
                    _stringBuilderCandidates.Add(lhsSymbol)
                End If

            Case "lset"
                newText = ConvertAssignment(stat, ArgumentKind.Scalar, "LSet6(§0, §1)")
                If stat.Arguments.Count >= 2 AndAlso stat.Arguments(0).Symbol.EvalTypeSymbol(_projectItem) IsNot Nothing _
                  AndAlso stat.Arguments(0).Symbol.TypeSymbol.Kind = SymbolKind.Type Then
                    ' Warn that an LSet between UDTs may require modifications.
                    AppendWarning(VB6WarningID.LSetMayRequireModifications)
                End If

            Case "rset"
                newText = ConvertAssignment(stat, ArgumentKind.Scalar, "RSet6(§0, §1)")

            Case "if", "if§"
                Dim conditionText = ConvertExpression(stat.Arguments(0), ArgumentKind.Scalar)
                newText = OutputCode.FormatCode("If §0 Then", conditionText)
                ' Any ":" after a single-line "Then" is dropped, because the following statement
                ' already follows Then on the same line.
                If delimiter.IndexOf(":"c) >= 0 Then delimiter = delimiter.Replace(":", String.Empty)
                MergeNestedIfs(newText, statements, statIndex)

            Case "elseif"
                Dim conditionText = ConvertExpression(stat.Arguments(0), ArgumentKind.Scalar)
                newText = OutputCode.FormatCode("ElseIf §0 Then", conditionText)
                If delimiter <> vbCrLf AndAlso statements(statIndex + 1).Keyword <> "rem" Then
                    ' Put the code following a single-line "ElseIf" on its own line.
                    delimiter = vbCrLf
                End If

            Case "else"

                If delimiter.IndexOf(":"c) >= 0 Then delimiter = delimiter.Replace(":", String.Empty)
                newText = "Else"

            Case "while", "do while", "do until", "loop while", "loop until", "select case"

                newText = OutputCode.FormatCode("§0§1", keywordRenamed, ConvertExpression(stat.Arguments(0), ArgumentKind.Scalar))

            Case "case"

                ' Note: Expressions in a Case line are handled differently from expressions in other statements.
                Dim tokens = stat.GetTokens(False)
                Dim index As Integer = 1
                newText = "Case "
                For Each item In stat.Arguments
                    While IsAnyOf(tokens(index), "Is", "=", "<>", "<", "<=", ">", ">=")
                        newText &= tokens(index) & " "
                        index += 1
                    End While
                    newText &= ConvertExpression(item, ArgumentKind.Scalar)
                    index = FindToken(tokens, index, ",", "To", String.Empty)
                    If tokens(index).Length > 0 Then
                        If EqualStrings(tokens(index), "To") Then newText &= " "
                        newText &= tokens(index) & " "
                        index += 1
                    End If
                Next

            Case "call"

                newText = OutputCode.FormatCode("§0§1", keywordRenamed, ConvertExpression(stat.Arguments(0), ArgumentKind.Object))
                FixMethodCall(stat, newText)

            Case "call§"
                newText = ConvertExpression(stat.Arguments(0), ArgumentKind.Object)
                FixMethodCall(stat, newText)

            Case "raiseevent"
                Dim eventSymbol As VBSymbol = stat.Arguments(0).Symbol

                If Not _projectItem.GenerateEventDispatchers() Then
                    ' Render a regular RaiseEvent statement.
                    newText = OutputCode.FormatCode("RaiseEvent §0", ConvertExpression(stat.Arguments(0), ArgumentKind.RaiseEvent))
                    ' RaiseEvent always gets an argument list, "()" when there are no arguments.
                    If Not newText.EndsWithChar(")"c) Then newText &= "()"
                Else
                    ' Raise the event through the generated EventDispatcher.
                    Dim args As String = String.Empty
                    For Each operand As VBArgument In stat.Arguments(0).Operands
                        args &= ", " & ConvertExpression(operand, ArgumentKind.Scalar)
                    Next
                    ' The dispatcher name comes from the delegate name. For example,
                    ' "ClickEventHandler" becomes "ClickEventDispatcher". Each argument is
                    ' prefixed with ", " so it follows the event name string.
                    Dim eventDispatcher = _projectItem.GetEventDelegateName(eventSymbol, True, False, Nothing).Replace("EventHandler", "EventDispatcher")
                    newText = OutputCode.FormatCode("§0.Raise(Me, ""§1""§2)", eventDispatcher, eventSymbol.NetName, args)
                End If

            Case "wend"

                newText = "End While"

            Case "for"

                Dim expressions = ConvertExpressions(stat, ArgumentKind.Scalar)

                Dim forStat = "For §0 = §1 To §2"
                ' A fourth expression is the Step value.
                If expressions.Length = 4 Then forStat &= " Step §3"
                Dim dtCode As String = String.Empty
                Dim defaultMember = TranslateHelpers.GetDefaultMemberArgument(expressions(0))

                ' A default-member or Date loop variable is iterated through a Double alias,
                ' "X_Alias As Double". The real variable is assigned from the alias as the first
                ' statement of the body. For a Date, the bounds are converted as Double values
                ' too.
                If defaultMember IsNot Nothing Then
                    expressions(0) = defaultMember & "_Alias As Double"
                    dtCode = OutputCode.FormatCode("§n§t§0 = §0_Alias", defaultMember)
                ElseIf stat.Arguments(0).GetTypeName(_projectItem, Nothing) = "Date" Then
                    defaultMember = expressions(0)
                    expressions(0) = defaultMember & "_Alias As Double"
                    Dim tempLoopVarSymbol = New VBSymbol(expressions(0), SymbolKind.LocalVar, Nothing, Types.Double)
                    expressions(1) = _converter.ConvertAssignmentValue(expressions(1), ArgumentKind.Scalar, stat.Arguments(1), tempLoopVarSymbol, Nothing)
                    expressions(2) = _converter.ConvertAssignmentValue(expressions(2), ArgumentKind.Scalar, stat.Arguments(2), tempLoopVarSymbol, Nothing)
                    dtCode = OutputCode.FormatCode("§n§t§0 = DoubleToDate6(§0_Alias)", defaultMember)
                End If
                newText = OutputCode.FormatCode(forStat, expressions) & dtCode

            Case "for each"
                Dim expressions = ConvertExpressions(stat, ArgumentKind.Object)
                Dim dtCode = String.Empty
                Dim loopVarSymbol As VBSymbol = stat.Arguments(0).Symbol

                ' Check whether the loop variable is wrapped in an AutoNew6() call.
                Dim autoNewMatch As Match = Regex.Match(expressions(0), "^AutoNew6\((?<var>.+?)\)")
                If autoNewMatch.Success Then
                    ' Use the variable without the AutoNew6() wrapper.
                    expressions(0) = autoNewMatch.Groups("var").Value
                ElseIf loopVarSymbol.IsVariant() AndAlso loopVarSymbol.IsVB6Variant() Then
                    ' For a VB6Variant, declare as "For Each X As Object" and assign it.
                    expressions(0) = loopVarSymbol.Name + "_Alias As Object"
                    dtCode = OutputCode.FormatCode("§n§t§0 = CVar6(§0_Alias)", loopVarSymbol.Name)
                End If

                Dim collectionVar As VBSymbol = stat.Arguments(1).Symbol
                Dim forEachText As String = "For Each §0 In §1"

                If collectionVar.ArrayRank() > 1 AndAlso Not collectionVar.TestModifiers(SymbolModifiers.UseVB6Array) Then
                    ' For Each over a multi-dimensional array is not supported.
                    AppendWarning(VB6WarningID.ForEachFunctionNotSupported)
                ElseIf collectionVar.EvalTypeSymbol(_projectItem) IsNot Nothing Then
                    ' For Each over a form or user control iterates its Controls6 collection.
                    If collectionVar.TypeSymbol.Kind = SymbolKind.Form OrElse collectionVar.TypeSymbol.Kind = SymbolKind.UserControl OrElse
                     IsAnyOf(collectionVar.TypeSymbol.Name, "Form", "MdiForm", "UserControl") Then
                        ' Expand a "For Each Ctl In {Form|UserControl|MdiForm}" statement to Controls6.
                        forEachText += ".Controls6"
                    End If
                End If

                newText = OutputCode.FormatCode(forEachText, expressions) & dtCode

            Case "end"
                newText = "ApplicationExit6(): End"

            Case "stop"
                newText = "Debugger.Break()"

            Case "error"
                If EqualStrings(stat.CodeText.Trim(), "Error.Clear") Then
                    newText = "Err.Clear"
                Else
                    newText = ConvertFormatExpressions("Err.Raise(§0)", stat, ArgumentKind.Scalar)
                End If

            Case "name"
                newText = ConvertFormatExpressions("VB.Rename(§0, §1)", stat, ArgumentKind.Scalar)

            Case "open"
                Dim expressions = ConvertExpressions(stat, ArgumentKind.Scalar)
                newText = OutputCode.FormatCode("FileOpen6(§4, §0, OpenMode.§1, OpenAccess.§2, OpenShare.§3, §5)",
                                                expressions)
            Case "close"
                Dim fileNumbers As String = ConvertFormatExpressions("{all}", stat, ArgumentKind.Scalar)
                ' A Close with no arguments renders as "FileClose6()", which closes all files.
                If fileNumbers = "MissingValue6" Then fileNumbers = String.Empty
                newText = OutputCode.FormatCode("FileClose6(§0)", fileNumbers)

            Case "lock", "unlock"
                ' The converted keyword is wrapped as "File" + keyword + "6", followed by the
                ' argument list.
                newText = OutputCode.FormatCode("File§06", keywordRenamed.TrimEnd()) +
                    ConvertFormatExpressions("({all})", stat, ArgumentKind.Scalar)

            Case "input"
                Dim expressions = ConvertExpressions(stat, ArgumentKind.Input)
                Dim argument As String
                ' expressions(0) is the file number. Each variable after it becomes its own
                ' FileInput6 call, joined with ": ". For example, "Input #1, a, b" becomes
                ' "FileInput6(1, a): FileInput6(1, b)".
                For index = 1 To expressions.Length - 1
                    If index > 1 Then newText &= ": "
                    argument = OutputCode.FormatCode("FileInput6(§0, §1)", expressions(0), expressions(index))
                    newText &= argument
                Next

            Case "line input"
                Dim expressions = ConvertExpressions(stat, ArgumentKind.Input)
                Dim rightmostOp As VBArgument = Nothing
                If stat.Arguments(1).GetRightmostOperand(rightmostOp).Symbol.IsFixedString() Then
                    TranslateHelpers.AppendValueSuffix(expressions(1))
                End If
                newText = OutputCode.FormatCode("§1 = FileLineInput6(§0)", expressions)

            Case "get", "put"
                Dim arg As VBArgument = stat.Arguments(0)
                newText = ConvertExpression(arg, ArgumentKind.Scalar)
                Dim destIsFixedString As Boolean = False
                If arg.Operands.Count >= 2 Then
                    Dim rightmostOp As VBArgument = Nothing
                    destIsFixedString = arg.Operands(1).GetRightmostOperand(rightmostOp).Symbol.IsFixedString()
                End If
                If destIsFixedString Then
                    ' Remove ".Value" because the translator generates a "Get/Put(file, datastring)"
                    ' method overload for fixed-length strings.
                    newText = newText.Replace(".Value", String.Empty)
                Else
                    ' Remove the DateToDouble6 call if the destination is not a fixed string.
                    newText = Regex.Replace(newText, "\bDateToDouble6\((?<var>.+?)\)", "${var}", RegexOptions.IgnoreCase)
                End If

            Case "width"
                ' Format as "FileWidth6(number, width)".
                newText = ConvertFormatExpressions("FileWidth6({all})", stat, ArgumentKind.Scalar)

            Case "erase"
                For Each eraseItem As VBArgument In stat.Arguments
                    If Not String.IsNullOrEmpty(newText) Then newText &= ": "
                    Dim rightmostOp As VBArgument = Nothing
                    Dim eraseSymbol As VBSymbol = eraseItem.GetRightmostOperand(rightmostOp).Symbol
                    newText &= If(eraseSymbol.IsStaticArray(), "ClearArray6(", "Erase6(") & ConvertExpression(eraseItem, ArgumentKind.Scalar) & ")"
                    If eraseItem.Symbol.Kind = SymbolKind.Parameter Then
                        AppendWarning(VB6WarningID.EraseCanBecomeByVal, eraseItem.Symbol.Name)
                    End If
                Next

            Case "load", "unload"

                Dim loadArgument = stat.Arguments(0)
                newText = ConvertExpression(loadArgument, ArgumentKind.Object)
                Dim rightmostOp As VBArgument = Nothing
                If loadArgument.GetRightmostOperand(rightmostOp).Symbol.IsControlArray() Then
                    ' Load or unload an individual control (possibly part of a control array).
                    Dim index As Integer = FindLastCharIndex(newText, "("c)
                    newText = OutputCode.FormatCode("§0.§1§2", newText.Substring(0, index),
                        TranslateHelpers.ConvertKeyword(keyword), newText.Substring(index))
                Else
                    ' Load or unload a dynamic control or UserControl.
                    newText = OutputCode.FormatCode("§06(§1)", TranslateHelpers.ConvertKeyword(keyword), newText)
                End If

            Case "next"
                newText = "Next"
                ' "Next i, j" closes two loops. Each extra variable adds ": Next" and one more
                ' level of indent decrement.
                For index = 1 To stat.CodeText.Split(","c).Length - 1
                    newText &= ": Next"
                    _codeIndentLevel -= 1
                Next

            Case "end if", "#end if"
                newText = TranslateHelpers.ConvertKeyword(keyword)

            Case "end property"
                ProcessCodeBlockEnd(currentSymbol, endCodeText)
                Dim propertyData As VBPropertyData = _projectItem.Properties(currentSymbol.Name)
                ' The trailing space keeps an empty accessor body from having zero length. The
                ' completion test below uses length to see that an accessor has been collected.
                ' The space is trimmed off before the property is generated.
                statText = GetCodeText() & " "
                statText = Regex.Replace(statText, "^\s+\r\n", String.Empty)
                Select Case currentSymbol.Kind
                    Case SymbolKind.PropertyGet
                        propertyData.GetCode = statText
                    Case SymbolKind.PropertyLet
                        propertyData.LetCode = statText
                    Case SymbolKind.PropertySet
                        propertyData.SetCode = statText
                End Select
                ' Return the current code generation area to the class level.
                SetCodeBuilder(_classCodeBuilder, _saveCodeIndentLevel + 1)
                ' The property is emitted only once every declared accessor has its code. Until
                ' then this "End Property" emits nothing.
                If (propertyData.GetSymbol Is Nothing OrElse propertyData.GetCode.Length > 0) AndAlso
                    (propertyData.LetSymbol Is Nothing OrElse propertyData.LetCode.Length > 0) AndAlso
                    (propertyData.SetSymbol Is Nothing OrElse propertyData.SetCode.Length > 0) Then
                    ' All code has been collected for this property; output the code for each Get, Let/Set property.
                    propertyData.GetCode = propertyData.GetCode.TrimEnd(" "c)
                    propertyData.LetCode = propertyData.LetCode.TrimEnd(" "c)
                    propertyData.SetCode = propertyData.SetCode.TrimEnd(" "c)
                    newText = GeneratePropertyCode(propertyData)
                End If

            Case String.Empty
                newText = stat.CodeText

            Case Else
                newText = statText
        End Select

        Select Case keyword

            Case "if§"
                ' A single-line If statement stores the code generated so far in a pending builder.
                _insideSingleLineIf = True

            ' A jump only marks a possible start. The next statement that is neither a label, a
            ' block end nor a comment makes the state unreachable.
            Case "goto", "return", "resume", "exit sub", "exit function", "exit property", "end", "exit for", "exit do"
                ' The code following an unconditional jump or exit may be unreachable.
                If Not _insideUnreachableCode Then
                    _startOfUnreachableCode = True
                End If

            Case "label§", "catch"
                ' A referenced label ends unreachable code.

                Dim methodInfo = _projectItem.GetProcInfo(currentSymbol)
                Dim labelInfo = methodInfo.GetLabelInfo(stat.GetLabelName())
                If labelInfo.IsReferenced Then
                    ' Stop processing unreachable code because this label is referenced.
                    _startOfUnreachableCode = False
                    _insideUnreachableCode = False
                ElseIf _startOfUnreachableCode Then
                    ' The label is not referenced, so the code that follows is unreachable.
                    _insideUnreachableCode = True
                End If

            Case "elseif", "else", "end if", "case", "case else", "end select", "next", "loop", "loop while", "loop until", "wend", "end with"
                ' Exit unreachable code at the end of a block that follows the jump directly, or at the end of
                ' the block at the same nesting level as the start of the unreachable code.
                ' A nested Else, End If, Case, etc., at a deeper level does not end unreachable code.
                If _startOfUnreachableCode OrElse
                    (_insideUnreachableCode AndAlso _unreachableCodeStackDepth >= _projectItem.CodeBlockStack.Count) Then
                    _startOfUnreachableCode = False
                    _insideUnreachableCode = False
                End If

            Case "end sub", "end function", "end property"
                ' The end of the method always ends unreachable code.
                _startOfUnreachableCode = False
                _insideUnreachableCode = False

            Case "let", "let§", "set"
                ' An assignment rendered as "Return ..." starts unreachable code.
                If _insideUnreachableCode Then
                ElseIf newText IsNot Nothing AndAlso newText.TrimStart().StartsWith("Return ", StringComparison.Ordinal) Then
                    _startOfUnreachableCode = True
                ElseIf _startOfUnreachableCode Then
                    _insideUnreachableCode = True
                End If

            Case String.Empty, "rem", "pragma§", "excluded§", "remarked§", "ignored§"
                ' A comment or pragma neither starts nor ends unreachable code.

            Case Else
                If _startOfUnreachableCode AndAlso Not _insideUnreachableCode Then
                    _insideUnreachableCode = True
                End If

        End Select

        Do While _needGetDefaultMember.Count > 0
            ' Search for a potential problem with a missing GetDefaultMember caused by declaring a Dim
            ' statement inside a code block but referencing it outside of the code block in a method.
            Dim defaultMember As String = _needGetDefaultMember(0)
            If Not newText.Contains(TranslateHelpers.WrapGetDefaultMember(defaultMember)) Then
                AppendWarning(VB6WarningID.NeedGetDefaultMember, defaultMember)
            End If
            Do
                _needGetDefaultMember.Remove(defaultMember)
            Loop While _needGetDefaultMember.IndexOf(defaultMember) >= 0
        Loop

        ' Search for a potential problem with defining a SetDefaultMember multiple times in a method
        ' with a single boolean variable.
        Do While _needSetDefaultMember.Count > 0
            AppendWarning(VB6WarningID.NeedSetDefaultMember, _needSetDefaultMember(0))
            _needSetDefaultMember.RemoveAt(0)
        Loop

        If _insideUnreachableCode Then

            Dim removeMode As MigrationMode = currentSymbol.GetEnumPragma("removeunreachablecode", MigrationMode.Off)

            ' This is the first unreachable statement. The warning is issued and the block depth
            ' recorded once. When removal is enabled, the warnings already pending for it are
            ' dropped, since the statement is removed or remarked.
            If _startOfUnreachableCode Then
                If removeMode = MigrationMode.Off Then
                    AppendWarning(VB6WarningID.UnreachableCode)
                Else
                    ' Discard pending warnings at the start of unreachable code.
                    _pendingWarnings.Length = 0
                    AppendWarning(VB6WarningID.PendingExitUnreachableCode)
                End If

                _startOfUnreachableCode = False
                _unreachableCodeStackDepth = _projectItem.CodeBlockStack.Count
            End If

            Select Case removeMode
                Case MigrationMode.Off
                Case MigrationMode.Remarks
                    ' Remark all statements until exiting unreachable code.
                    newText = PrefixIgnored(newText, isFirstStatementOnLine, True)
                Case MigrationMode.On
                    ' Remove the unreachable statement.
                    newText = Nothing
                    ' A removed statement also loses its delimiter, so no empty separator is left
                    ' behind.
                    delimiter = Nothing
            End Select

        End If

        If IsAnyOf(keyword, "end sub", "end function", "end property") Then
            _remarkMethodBody = False
        End If

        If Not _insideSingleLineIf Then
            ' The indent is decreased before the closing line is emitted and increased after the
            ' opening line. "select case" and "end select" change it by two, because Case lines
            ' sit one level deeper than Select and their bodies one level deeper again.
            If Array.IndexOf(s_decrementIndentKeywords, keyword) >= 0 Then
                _codeIndentLevel -= 1
                If keyword = "end select" Then
                    _codeIndentLevel -= 1
                End If
            End If
            EmitPendingWarnings(newText)
            If newText IsNot Nothing Then
                If delimiter IsNot Nothing Then
                    newText &= delimiter
                End If
                If Not _ignoreNextStatement Then
                    EmitCode(newText)
                End If
                If Array.IndexOf(s_appendBlankLineKeywords, keyword) >= 0 Then
                    EmitCode("§n")
                End If
            End If
            If Array.IndexOf(s_incrementIndentKeywords, keyword) >= 0 Then
                _codeIndentLevel += 1
                If keyword = "select case" Then
                    _codeIndentLevel += 1
                End If
            End If
            _ignoreNextStatement = False

        Else
            ' Collect the code of a single-line If statement until the end of the line.
            OutputCode.AppendCode(_pendingCodeBuilder, newText & delimiter)
            ' The delimiter from the source decides the end of line. The local delimiter may have
            ' been changed above, for example by dropping a ":".
            If stat.Delimiter = vbCrLf Then
                ' The end of the line ends the single-line "If ... Then ..." structure; emit its code.
                _startOfUnreachableCode = False
                _insideSingleLineIf = False
                Dim pendingCode As String = _pendingCodeBuilder.ToString
                EmitPendingWarnings(pendingCode)
                If Not _ignoreNextStatement Then EmitCode(pendingCode)
                _pendingCodeBuilder.Length = 0
                _ignoreNextStatement = False
            End If

        End If

        If Not String.IsNullOrEmpty(endCodeText) Then
            EmitCode(endCodeText)
        End If

        If IsAnyOf(keyword, "end sub", "end function", "end property", "end type", "end enum") Then
            _currentBlockRemoveMode = MigrationMode.Off
        ElseIf IsAnyOf(keyword, "sub", "function", "property get", "property let", "property set") _
            AndAlso _projectItem.PeekSymbol().GetOption("RemarkMethodBody") Then
            _remarkMethodBody = True
        End If

        ' The code-block stack is updated last. The unreachable-code depth checks above therefore
        ' see the depth before this statement.
        _projectItem.UpdateCodeBlockStack(statements, statIndex, currentSymbol, False)
        ' _outputModeScope counts non-empty statements emitted under a temporary output mode. When
        ' it reaches zero, the mode returns to On.
        If Not String.IsNullOrEmpty(newText) AndAlso _outputMode <> MigrationMode.On AndAlso _outputModeScope > 0 Then
            _outputModeScope -= 1
            If _outputModeScope = 0 Then _outputMode = MigrationMode.On
        End If

        _lastReplaceStatementText = Nothing

    End Sub

#End Region

End Class
