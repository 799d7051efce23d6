' Turns parsed VB6 procedure symbols and statements into VB.NET source text, working against the
' shared state of the partial CodeGenerator class. ProcessCodeBlockStart and ProcessCodeBlockEnd
' bracket each method: the start pushes the symbol, resets per-method fields, and decides on
' Try/Catch, Try/Finally cleanup and GOSUB conversion; the end reads those same fields to emit the
' matching Catch, Finally, epilogue and End Try before popping the symbol. GetUnusedMemberWarning,
' PrefixIgnored and MergeNestedIfs decide whether code is emitted, remarked out or merged, and
' they record warnings along the way. The remaining helpers produce smaller pieces such as
' Overrides signatures, Shadows prefixes, return-value initializers, a static constructor and
' DefaultValue attributes.
Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions
Imports VB = Microsoft.VisualBasic
Imports System.Reflection
Imports VBLibrary
Imports System.Runtime.InteropServices
Imports System.Resources
Imports System.Text
Imports System.ComponentModel
Imports VBMigration.Translator

Partial Public Class CodeGenerator

    ''' <summary>
    ''' Gera codigo para uma das funções bem conhecidas
    ''' </summary>
    ''' <param name="text">Nome da funçao a ser gerada</param>
    ''' <returns>False quando o nome não é reconhecido</returns>
    Private Function GenerateWellKnownMember(currSymbol As VBSymbol, ByRef text As String) As Boolean

        ' Splits the symbol name at its last underscore into interface and member. For example,
        ' "ObjectControl_Activate" gives interface "ObjectControl" and member "Activate". On a
        ' match it puts an override signature into text and returns True.
        Dim pos As Integer
        Dim memberName As String
        Dim interfaceName As String

        ' With no underscore the name cannot be an interface member, so no text is produced.
        pos = currSymbol.Name.LastIndexOf("_"c)
        If pos < 0 Then
            Return False
        End If
        interfaceName = currSymbol.Name.Remove(pos)
        memberName = currSymbol.Name.Substring(pos + 1)

        'verifica se o membro pertence a uma interface implementada
        If _projectItem.ImplementedWellKnownInterfaces.ContainsKey(interfaceName) Then
            ' ObjectControl members map to overrides only when they take no parameters and the
            ' item is an MTS class. Any other member name returns False and leaves text unchanged.
            If EqualStrings(interfaceName, "ObjectControl") AndAlso currSymbol.ParametersCount = 0 AndAlso _projectItem.IsMtsClass Then
                'Interface ObjectControl

                Select Case memberName.ToLower
                    Case "activate"
                        text = "Protected Overrides Sub Activate()"
                    Case "deactivate"
                        text = "Protected Overrides Sub Deactivate()"
                    Case "canbepooled"
                        text = "Protected Overrides Function CanBePooled() As Boolean"
                    Case Else
                        Return False
                End Select
                Return True

            ElseIf EqualStrings(interfaceName, "IObjectConstruct") AndAlso EqualStrings(memberName, "Construct") AndAlso _
                currSymbol.ParametersCount = 1 AndAlso _projectItem.IsMtsClass Then
                'Interface IObjectConstruct

                text = FormatCode("Protected Overrides Sub Construct(comPlusConstructString As String)§n§tDim §0 As New §1(comPlusConstructString)§n", _
                                  currSymbol.Symbols(0).NetName, Types.VB6ObjectConstruct.Name)
                ' The Construct override declares a local with the VB6 parameter's .NET name,
                ' built from the construct string, so the VB6 body that follows can keep using its
                ' own parameter name.
                Return True
            End If
        End If
        ' Also reached when the interface is not listed as implemented, or when IObjectConstruct
        ' does not meet its name, arity or MTS conditions.
        Return False
    End Function

    ''' <summary>
    ''' Obtém o codigo gerado e inicializa o _codeBuilder
    ''' </summary>
    ''' <returns>código gerado por ConvertLine()</returns>
    ''' <remarks>Como o codigo pode ser gerado em seções (#if, #else,...),
    ''' mantém o codigo gerado a partir da ultima chamada a GetCodeText</remarks>
    Private Function GetCodeText() As String
        ' Returns everything accumulated since the previous call and then empties the builder, so
        ' each conditional-compilation section is collected separately.
        GetCodeText = _codeBuilder.ToString
        _codeBuilder.Length = 0
    End Function

    ''' <summary>
    ''' Returns "Shadows " when the .NET base class for this item kind already has a public,
    ''' protected or protected-friend member with the same name, ignoring case. Otherwise it returns
    ''' an empty string.
    ''' </summary>
    Private Function GetShadowsPrefix(name As String) As String
        Dim currentClass As Type
        Dim [shadows] As Boolean
        Dim lookupFlags As BindingFlags

        ' Item kinds with no .NET base class never need Shadows.
        currentClass = GetNetBaseClass(_projectItem.Kind)
        If currentClass IsNot Nothing Then
            'verifica se o metodo ja existe na classe, considerando os metodos public ou protected, estaticos ou não 
            lookupFlags = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
            [shadows] = False
            ' NonPublic is included so that protected members are found; IsShadowableMethod and
            ' the field checks then drop private and assembly-only members.
            For Each m As MemberInfo In currentClass.GetMember(name, lookupFlags)
                Dim method As MethodInfo
                Dim prop As PropertyInfo
                Dim evt As EventInfo
                method = TryCast(m, MethodInfo)
                If method IsNot Nothing AndAlso IsShadowableMethod(method) Then
                    [shadows] = True
                End If
                prop = TryCast(m, PropertyInfo)
                ' A property is judged by its first accessor, and an event by its add method.
                If prop IsNot Nothing AndAlso IsShadowableMethod(prop.GetAccessors(True)(0)) Then
                    [shadows] = True
                End If
                evt = TryCast(m, EventInfo)
                If evt IsNot Nothing AndAlso IsShadowableMethod(evt.GetAddMethod) Then
                    [shadows] = True
                End If
                Dim fld As FieldInfo
                ' The field lookup uses the name and flags rather than m, so it gives the same
                ' result on every pass of the loop.
                fld = currentClass.GetField(name, lookupFlags)
                If fld IsNot Nothing Then
                    If fld.IsPublic OrElse fld.IsFamily OrElse fld.IsFamilyOrAssembly Then
                        [shadows] = True
                    End If
                End If
            Next

            If [shadows] Then
                Return "Shadows "
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' When a class is rendered as a module and defines Class_Initialize, returns a region with a
    ''' parameterless Sub New that calls Class_Initialize_VB6. Otherwise it returns an empty string.
    ''' </summary>
    Friend Shared Function GetStaticConstructorCode(prjItem As VBProjectItem) As String
        If prjItem.RenderMode = ClassRenderMode.Module AndAlso prjItem.IsMethodDefined("Class_Initialize") Then

            Dim modifier As String = If(prjItem.Kind <> ProjectItemKind.Module AndAlso prjItem.RenderMode <> ClassRenderMode.Module, "Shared ", String.Empty)
            Return FormatCode("§n#Region ""Static constructor""§n§n§0Sub New()§n§t' Executa o metodo de construcao de classes original do VB6§n§tClass_Initialize_VB6()§nEnd Sub§n§n#End Region§n§n", modifier)
        End If
        Return String.Empty
    End Function

    Private Function GetUnusedMemberWarning(symbol As VBSymbol, _
                                            Optional ByRef outputText As String = Nothing, _
                                            Optional autoAppend As Boolean = False, _
                                            Optional ByRef removeOption As MigrationMode = MigrationMode.Off) As String
        ' Builds the remark text for unused, removed, default-typed or unsupported symbols.
        ' Through the ByRef removeOption it also tells the caller whether the member is removed or
        ' remarked out, and it changes outputText to match.
        Dim warn As VB6WarningID = VB6WarningID.None
        Dim result As String = String.Empty
        Dim prjItemSymbol = _projectItem.PeekSymbol
        Dim removePragma As VBPragma
        Dim removeValue As Boolean

        'exceção tem prioridade sobre qualquer outra regra
        If Not _solution.HasExcludedMethodBody OrElse
                Not symbol.IsPublic OrElse Not symbol.IsMethodOrProperty Then

            ' When the solution excludes method bodies, public methods and properties skip this
            ' unused check. An unreferenced symbol is a candidate for removal; one referenced only
            ' in the narrower sense is flagged as an unused constant or variable.
            If Not symbol.IsReferenced(False) Then
                warn = VB6WarningID.MethodUnused

            ElseIf Not symbol.Parent.IsCodeBlock AndAlso Not symbol.IsReferenced(True) Then
                warn = VB6WarningID.ConstVarNotUsed
            End If
        End If

        If warn <> VB6WarningID.None Then
            removeOption = MigrationMode.Off

            removePragma = symbol.SearchPragma("removeunusedmembers")
            If removePragma IsNot Nothing Then
                removeOption = CType([Enum].Parse(Types.MigrationMode, removePragma.Arguments(0)), MigrationMode)

                removeValue = CBool(removePragma.Arguments(1))
                If removeValue Then
                    ' When that Boolean is true, members that late binding can reach, and the
                    ' warning value compared here, are kept by forcing the mode back to Off.
                    If warn = 1297 OrElse symbol.CanBeReferencedViaLateBinding() Then
                        'não pode remover membros referenciados através de late-binding
                        ' quando a remoção de valores não utilizados está habilitada
                        removeOption = MigrationMode.Off
                    End If
                End If
            End If
            ' Remarks mode prefixes each line with the excluded marker; On mode drops the text
            ' entirely. The warning then becomes its Removed variant, except for symbols whose
            ' value is a project item.
            If removeOption <> MigrationMode.Off Then
                If removeOption = MigrationMode.Remarks Then
                    If outputText IsNot Nothing Then

                        outputText = PrefixIgnored(outputText, True, True)
                    End If
                ElseIf removeOption = MigrationMode.On Then
                    outputText = String.Empty
                End If

                If Not TypeOf symbol.Value Is VBProjectItem Then
                    Select Case warn
                        Case VB6WarningID.MethodUnused
                            warn = VB6WarningID.MethodRemoved
                        Case VB6WarningID.ConstVarNotUsed
                            warn = VB6WarningID.ConstVarRemoved
                    End Select
                End If
            End If
        End If

        ' A ByVal parameter that is neither flagged by the checks above nor assigned gets
        ' ParamNotUsed.
        If warn = VB6WarningID.None AndAlso symbol.Kind = SymbolKind.Parameter AndAlso
                          Not symbol.TestModifiers(SymbolModifiers.ByRef) AndAlso
                          Not symbol.IsAssigned() Then
            warn = VB6WarningID.ParamNotUsed
        End If

        ' The warning is emitted only if it is enabled for this symbol. autoAppend also records it
        ' through AppendWarning, in addition to returning the remark text.
        If warn <> VB6WarningID.None AndAlso VBWarning.CheckWarningIsEnabled(warn, symbol) Then
            If autoAppend Then
                AppendWarning(warn, symbol.Name)
            End If
            result = VBWarning.GetRemarkText(symbol, warn, 0, symbol.Name)
        End If

        ' Default-typed and parameter remarks are added only when neither this member nor the
        ' enclosing block is being removed or remarked out.
        If removeOption = MigrationMode.Off AndAlso
                          _currentBlockRemoveMode = MigrationMode.Off Then
            If symbol.IsVariableOrConstant() OrElse symbol.IsFunctionOrProperty() Then
                If symbol.TestModifiers(SymbolModifiers.MissingAs) Then
                    result += VBWarning.GetRemarkText(symbol, VB6WarningID.DefaultTyped, 0, symbol.Name)
                End If
            End If

            If Not _projectItem.ExcludeMethodBody AndAlso _
                            symbol.IsMethod(False) AndAlso
                            Not symbol.IsImplicitlyReferenced Then
                For Each par In symbol.Parameters
                    If par.TestModifiers(SymbolModifiers.MissingAs) Then
                        result += VBWarning.GetRemarkText(par, VB6WarningID.DefaultTyped, 0, par.Name)
                    End If

                    If par.TestModifiers(SymbolModifiers.ParamArray) AndAlso par.IsAssigned() AndAlso par.GetFixParamArrayPragma() = 0 Then
                        If autoAppend Then
                            AppendWarning(VB6WarningID.ParamArrayUnsupported, par.Name)
                        End If
                        result += VBWarning.GetRemarkText(prjItemSymbol, VB6WarningID.ParamArrayUnsupported, 0, par.Name)

                    Else
                        Dim addressOfNetReq As Boolean = False
                        If Not par.RendersAsByVal(addressOfNetReq) AndAlso
                                         addressOfNetReq Then
                            If autoAppend Then
                                AppendWarning(VB6WarningID.ParamNotUsed, par.Name)
                            End If
                            result += VBWarning.GetRemarkText(prjItemSymbol, VB6WarningID.ParamNotUsed, 0, par.Name)
                        End If
                    End If
                Next
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Gera comando dim para inicializar a variavel de retorno 
    ''' </summary>
    ''' <param name="symbol">metodo</param>
    Private Function InitializeReturnValue(symbol As VBSymbol) As String
        ' Runs only when the InitReturnValue option is set. Boolean gets False, the listed numeric
        ' types get 0 and Date gets EmptyDate6; any other type produces no line.
        If symbol.GetOption("InitReturnValue") Then

            If IsAnyOf(symbol.TypeName, "Boolean") Then
                Return FormatCode("§t§0 = False§n", symbol.Name)

            ElseIf IsAnyOf(symbol.TypeName, "Byte", "Integer", "Long", "Double", "Decimal") Then
                Return FormatCode("§t§0 = 0§n", symbol.Name)

            ElseIf IsAnyOf(symbol.TypeName, "Date") Then
                Return FormatCode("§t§0 = EmptyDate6§n", symbol.Name)

            End If
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' True for members of a parent whose full name starts with "VBA.", except those under
    ''' DateAndTime, FileSystem or _HiddenModule and those named Rnd or Input.
    ''' </summary>
    Private Function IsMovableVBAMethod(symbol As VBSymbol) As Boolean
        Dim vbParent = symbol.Parent
        Return vbParent IsNot Nothing AndAlso
                vbParent.FullName.StartsWith("VBA.", StringComparison.Ordinal) AndAlso
                Not IsAnyOf(vbParent.Name, "DateAndTime", "FileSystem", "_HiddenModule") AndAlso
            Not IsAnyOf(symbol.Name, "Rnd", "Input")
    End Function

    ''' <summary>
    ''' Accepts public, protected and protected-friend methods; Nothing returns False.
    ''' </summary>
    Private Function IsShadowableMethod(mi As MethodInfo) As Boolean
        Return mi IsNot Nothing AndAlso
               (mi.IsPublic OrElse mi.IsFamily OrElse mi.IsFamilyOrAssembly)
    End Function

    Private Sub MergeNestedIfs(ByRef outputText As String,
                               statements As List(Of VBStatement),
                               statIndex As Integer)
        Dim pr As VBPragma = _projectItem.PeekSymbol.SearchPragma("mergeifs")
        If pr IsNot Nothing AndAlso CBool(pr.Arguments(0)) Then
            ' The chosen format is passed to GenerateMergeIfsCode.
            Dim ifFmt As String = If(CBool(pr.Arguments(1)), "(§0)", "§0")
            ' ifcnt is the current If depth. divideCount becomes the depth where pure nesting
            ' stops, meaning the first statement at any level that is neither an If nor a remark.
            ' It stays -1 until that point.
            Dim ifcnt As Integer = 0
            Dim divideCount As Integer = -1
            ' startLevel and endLevel map each depth from 1 to 50 to the statement index of its If
            ' and End If.
            Dim startLevel(50) As Integer
            Dim endLevel(50) As Integer
            Dim inMultiLineRem As Boolean = False
            Dim innermostIfLevelWithRemark As Integer = -1
            ' Example: "If a / If b / If c / x / End If / End If / End If" records If indexes at
            ' depths 1 to 3, and x sets divideCount to 3. Each End If then fills endLevel at its
            ' depth, and the scan stops when depth returns to 0.
            For i = statIndex To statements.Count - 1
                Dim currStat As VBStatement = statements(i)
                ' While inside a multi-line remark, statements are skipped until one ends with a
                ' newline delimiter.
                If inMultiLineRem Then
                    If currStat.Delimiter = vbNewLine Then
                        inMultiLineRem = False
                    End If
                Else
                    If currStat.IsRemarkOrEmpty(True) Then
                    ElseIf currStat.Keyword = "if" Then
                        ' Once divideCount is set, a later If at or below that depth lowers it,
                        ' because that level no longer holds a single If.
                        ifcnt += 1
                        If divideCount < 0 Then
                            startLevel(ifcnt) = i
                        ElseIf ifcnt <= divideCount Then
                            divideCount = ifcnt - 1
                        End If
                    ElseIf currStat.Keyword = "if§" Then
                        If divideCount < 0 Then
                            If innermostIfLevelWithRemark < 0 Then
                                innermostIfLevelWithRemark = ifcnt
                            End If
                            ifcnt += 1
                            startLevel(ifcnt) = i
                        Else
                            If ifcnt < divideCount Then
                                divideCount = ifcnt
                            End If
                            inMultiLineRem = True
                        End If
                    ElseIf currStat.Keyword = "end if" Then
                        ' The first End If fixes the split at the current depth. End Ifs at or
                        ' above the split are recorded so their levels can be excluded later.
                        If divideCount < 0 Then
                            divideCount = ifcnt
                        End If
                        If ifcnt <= divideCount Then
                            endLevel(ifcnt) = i
                        End If
                        ifcnt -= 1
                        If ifcnt = 0 Then
                            Exit For
                        End If
                    ElseIf IsAnyOf(currStat.Keyword, "elseif", "else") Then
                        If divideCount < 0 Then
                            divideCount = ifcnt
                        End If
                        If ifcnt <= divideCount Then
                            divideCount = ifcnt - 1
                        End If
                    ElseIf divideCount < 0 OrElse ifcnt < divideCount Then
                        divideCount = ifcnt
                    End If

                    ' At depth 0 or 1 there is nothing to merge, so scanning stops early.
                    If divideCount = 0 OrElse divideCount = 1 Then
                        Exit For
                    End If
                    ' At a line end, the depth falls back to the level remembered for "if§". If
                    ' that level is 0 the scan ends.
                    If currStat.Delimiter = vbNewLine Then
                        If innermostIfLevelWithRemark >= 0 Then
                            ifcnt = innermostIfLevelWithRemark
                            innermostIfLevelWithRemark = -1
                            If ifcnt = 0 Then
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next
            ' Merging needs at least two levels. The inner If and End If statements from level 2
            ' to divideCount are re-keyed "excluded§" so that they are not emitted again.
            If divideCount >= 2 Then
                outputText = GenerateMergeIfsCode(statements, ifFmt, divideCount, startLevel)
                Dim divideCountStr As String = divideCount.ToString
                If divideCount <= 6 Then
                    ' Choose is 1-based: divideCount 2 gives "", 3 gives "Two" and 6 gives "Five".
                    ' Values above 6 keep their digits.
                    divideCountStr = CStr(Choose(divideCount, "", "", "Two", "Three", "Four", "Five", "Six"))
                End If
                AppendWarning(VB6WarningID.MergeNestedIf, divideCountStr)
                For i = 2 To divideCount
                    statements(startLevel(i)).Keyword = "excluded§"
                    If endLevel(i) > 0 Then
                        statements(endLevel(i)).Keyword = "excluded§"
                    End If
                Next

            End If
        End If
    End Sub

    'Verifica se o metodo esta vazio (sub/function/property let/set sem statement)
    Private Function MethodCanBeIgnored(statIndex As Integer, ByVal acceptAssignmentsToFields As Boolean) As Boolean
        ' Returns True only if the body reaches "end sub", "end function" or "end property"
        ' through remarks, empty statements and assignments to this class's own fields. Any other
        ' statement makes it False.
        Dim i As Integer, stat As VBStatement, keywd As String
        ' Running past the last statement without meeting an end keyword also returns False.
        For i = statIndex + 1 To _projectItem.Statements.Count - 1
            stat = _projectItem.Statements(i)
            If Not stat.IsRemarkOrEmpty(True) Then
                keywd = stat.Keyword
                If IsAnyOf(keywd, "end sub", "end function", "end property") Then
                    Return True
                ElseIf IsAnyOf(keywd, "let", "let§", "set") Then
                    Dim left As VBArgument, leftmost As VBSymbol, rightmost As VBSymbol, otherArg As VBArgument = Nothing
                    left = stat.Arguments(0)
                    leftmost = left.GetRightmostOperand(otherArg).Symbol
                    rightmost = stat.Arguments(1).Symbol
                    If leftmost.Kind = SymbolKind.ClassVar AndAlso
                            leftmost.Parent Is _projectItem.Symbol Then
                        ' In field mode, Let assignments are accepted. A Set is accepted only when
                        ' it assigns Nothing to a field whose type is not disposable.
                        If acceptAssignmentsToFields Then
                            If keywd = "set" AndAlso
                                        (leftmost.TypeSymbol.TestModifiers(SymbolModifiers.Disposable) OrElse
                                         rightmost.Name <> "Nothing") Then
                                Exit For
                            End If
                        Else
                            ' Otherwise the assignment is accepted only when
                            ' FindConstantAssignment returns a non-empty text for that field.
                            If String.IsNullOrEmpty(FindConstantAssignment(statIndex, leftmost, False)) Then
                                Exit For
                            End If
                        End If
                    Else
                        Exit For
                    End If
                Else
                    Exit For
                End If
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Prefixes each non-blank code line with an ignored or excluded marker, placed after its
    ''' indentation. Text is changed only when firstStatementOfLine is true; Nothing passes through
    ''' unchanged.
    ''' </summary>
    Private Function PrefixIgnored(text As String,
                        firstStatementOfLine As Boolean,
                        Optional excludeMode As Boolean = False) As String
        Dim lines() As String
        Dim i As Integer
        Dim ignoredString As String = If(excludeMode, "' EXCLUIDO: ", "' IGNORADO: ")

        If firstStatementOfLine AndAlso
                  text IsNot Nothing Then
            lines = SplitLines(text)
            For i = 0 To lines.Length - 1
                ' Lines that already start with one of these markers, or with the listed info
                ' remarks, are left alone so that repeated calls do not stack prefixes.
                If lines(i).Trim.Length > 0 AndAlso
                           Not Regex.IsMatch(lines(i),
                               "^[ \t]*'\s+(IGNORADO: |EXCLUIDO: |CONVERSAO_INFO \(#(0701|0711)\))",
                               RegexOptions.IgnoreCase) Then
                    ' The indent group accepts spaces, tabs and the §t token, so the marker lands
                    ' after any indentation that has not yet been expanded.
                    lines(i) = Regex.Replace(lines(i),
                               "^(?<indent>([ \t]|§t)*)(?<code>.*)$",
                               "${indent}" & ignoredString & "${code}")
                End If
            Next
            ' Lines are rejoined with vbNewLine, whatever line breaks the input used.
            text = String.Join(vbNewLine, lines)
        End If
        Return text

    End Function

    ''' <summary>
    ''' Faz conversoes de constantes que podem acabar gerando erros de compilacao
    ''' </summary>
    ''' <param name="symb">constante a ser verificada</param>
    ''' <remarks>Converte constantes sem tipo, ou do tipo Variant em uma constante
    ''' tipada, e FixedLengthString em uma string normal</remarks>
    Private Sub PrepareConstForConversion(symb As VBSymbol)
        ' An untyped or Variant constant is evaluated, and the type name comes from the resulting
        ' value. TypeSymbol is cleared so that it is resolved again from that name.
        If symb.IsVariant OrElse symb.TestModifiers(SymbolModifiers.MissingAs) Then
            Dim o As Object = VBArgument.Evaluate(symb.Value.ToString, _projectItem, ArgumentKind.Scalar, False)
            symb.TypeSymbol = Nothing
            symb.TypeName = ParseHelpers.GetConstantTypeName(o, False)

        ElseIf symb.IsFixedString() Then
            Dim stringValue As String = TranslateHelpers.Unquote(symb.Value.ToString)
            symb.Value = TranslateHelpers.EmbedInQuotes(VB6FixedString.Truncate(stringValue, CInt(symb.FixedStringSize), " "c), False)
            symb.TypeName = "String"
            symb.TypeSymbol = VBSymbols.VB6String
        End If

    End Sub

    ''' <summary>
    ''' Processa o fim de um bloco: sub, function, property get/set/let, type...end type, enum...end enum
    ''' </summary>
    Private Sub ProcessCodeBlockEnd(currSymbol As VBSymbol,
                                      Optional ByRef separateMethods As String = "")
        ' Counterpart of ProcessCodeBlockStart. It relies on the per-method fields that the start
        ' set, and it must be called once for each start so that PopSymbol balances PushSymbol.
        Dim buff As StringBuilder
        'verifica se existe um Exit Sub/Function pendente
        If _methodExitCode.Length > 0 Then
            ' When a Finally block will be generated, the pending exit code is emitted inside it,
            ' not here.
            If Not _methodMustCleanup Then
                EmitCode("§0§n", _methodExitCode)
            End If
        End If

        ' This closes any separate method opened for a label and restores the main builder before
        ' the rest of the closing code is emitted.
        ProcessEndOfSeparateMethod(currSymbol)

        ' The separate-method text is returned to the caller and the builder is cleared. It is
        ' remarked out when the whole block is.
        separateMethods = _separateMethodCodeBuilder.ToString
        _separateMethodCodeBuilder.Length = 0
        If _currentBlockRemoveMode = MigrationMode.Remarks Then
            separateMethods = PrefixIgnored(separateMethods, True, True)
        End If

        'verifica se existe um ON GOSUB/GOTO para defnir     
        If _returnLabelCount > 0 Then
            Dim labelNumber As Integer
            'emite código de finalização do GOSUB
            buff = _codeBuilder
            ' The GOSUB return dispatcher is built in a temporary builder and added to the
            ' epilogue, so it follows the Exit statement rather than the normal flow.
            _codeBuilder = New StringBuilder

            ' The dispatcher raises error 3 if the return stack is empty; otherwise it pops the
            ' return number and jumps to the matching label.
            EmitCode("§0§1:§nIf §2.Count = 0 Then Err.Raise(3)§nSelect Case §2.Pop()§n", _labelPrefix, ReturnHandlerName, ReturnStackName)
            ' Example: with _returnLabelCount 2 and both labels generated, it emits "Case 1: GoTo
            ' <prefix>label1" and "Case 2: GoTo <prefix>label2".
            For labelNumber = 1 To _returnLabelCount
                Dim returnLabelText As String = _labelPrefix & ReturnLabelName & labelNumber.ToString
                ' Only return labels actually generated, with value MigrationMode.On in
                ' _generatedLabels, get a Case.
                If _generatedLabels.ContainsKey(returnLabelText) AndAlso _
                            _generatedLabels(returnLabelText) = MigrationMode.On Then
                    EmitCode("§tCase §0: GoTo §1§n", labelNumber, returnLabelText)
                End If
            Next

            EmitCode("End Select§n")
            _methodEpilogueCode &= _codeBuilder.ToString
            _codeBuilder = buff
        End If

        'verifica se existe um cleanup code pendente
        If _methodEpilogueCode.Length > 0 Then
            ' An Exit statement is emitted first so the normal path never falls into the epilogue.
            ' Kind names such as PropertyGet reduce to "Property".
            Dim exitStatement As String = currSymbol.Kind.ToString
            If exitStatement.StartsWith("Property", StringComparison.Ordinal) Then
                exitStatement = "Property"
            End If
            EmitCode("Exit §0§n§n§1§n", exitStatement, _methodEpilogueCode)
        End If

        'verifica se existe um final pendente: Limpeza de variaveis ou On Error Resume Next
        If _methodUsesTryCatch Then
            ' The Catch is emitted only when the procedure has On Error Resume Next. It is
            ' outdented by one level so it lines up with the Try.
            Dim vbProc = _projectItem.GetProcInfo(currSymbol)
            If vbProc IsNot Nothing AndAlso
                vbProc.HasOnErrorResumeNext Then
                _codeIndentLevel -= 1
                EmitCode("Catch§n")
                _codeIndentLevel += 1
                If _methodExitCode.Length > 0 Then
                    If Not _methodMustCleanup Then
                        EmitCode("§t§0§n", _methodExitCode)
                    End If
                End If
            End If
        End If

        ' The Finally disposes class variables and then runs any pending exit code. In this branch
        ' the Try was opened by ProcessCodeBlockStart with cleanup.
        If _methodMustCleanup Then
            EmitCode("Finally§n§t' Limpa todas as variaveis diposable§n")

            'emite código para liberar as variaveis do tipo classe
            EmitCode(GenerateSetNothingCode(currSymbol, 1))

            If _methodExitCode.Length > 0 Then
                EmitCode("§t§0§n", _methodExitCode)
            End If

            EmitCode("End Try§n")

        ElseIf _methodUsesTryCatch Then
            ' A plain Try/Catch indented its body, so the level is restored before End Try.
            _codeIndentLevel -= 1
            EmitCode("End Try§n")
        End If

        'termina o setor do metodo/classe
        _projectItem.PopSymbol()
        ' The epilogue is cleared here so the next method starts empty.
        _methodEpilogueCode = String.Empty
    End Sub

    ''' <summary>
    ''' Processa o inicio de uma expressao: sub, function, property get/set/let, type...end type, enum...end enum
    ''' </summary>
    Private Sub ProcessCodeBlockStart(currSymbol As VBSymbol, ByRef outputText As String, ByRef delimiter As String)
        ' Opens a method or type block. It resets all per-method state, adds the unused-member
        ' remark, and decides error handling, GOSUB conversion and local declarations. These
        ' decisions are appended to outputText for ProcessCodeBlockEnd to close.
        Dim propSymbol As VBSymbol
        Dim unusedMemberWarning As String
        Dim procInfo As VBProcedure
        Dim hasGosubs As Boolean
        Dim oldLabel As LabelInfo
        Dim oldLabelSuffix As String
        ' The symbol pushed here stays current for the body and is popped in ProcessCodeBlockEnd.
        _projectItem.PushSymbol(currSymbol, False)
        _returnLabelCount = 0
        _skipLabelCount = 0
        _onGotoCount = 0
        _methodEpilogueCode = String.Empty
        _insideSingleLineIf = False
        _methodMustCleanup = False
        _methodUsesTryCatch = False
        _labelPrefix = String.Empty
        _startOfUnreachableCode = False
        _insideUnreachableCode = False
        _stringBuilderCandidates.Clear()
        _currentBlockRemoveMode = MigrationMode.Off
        _generatedLabels.Clear()
        _methodExitCode = String.Empty
        Dim localDimStatements As String = String.Empty
        ' delimiter is cleared so the caller adds no separator after the header.
        outputText &= vbNewLine
        delimiter = Nothing

        ' This also sets _currentBlockRemoveMode, which the rest of this method and the statement
        ' converters use to remove or remark out the body.
        unusedMemberWarning = GetUnusedMemberWarning(currSymbol, Nothing, False, _currentBlockRemoveMode)

        ' Override headers from GenerateWellKnownMember get no unused-member remark.
        If Not outputText.Contains("Protected Overrides ") Then
            outputText = unusedMemberWarning & outputText
            If _currentBlockRemoveMode = MigrationMode.On Then
                AppendCode(_codeBuilder, _codeIndentLevel, unusedMemberWarning)
            End If
        End If

        If currSymbol.IsKindOf(SymbolKind.PropertyGet, SymbolKind.PropertyLet, SymbolKind.PropertySet) Then
            ' For property accessors, the property symbol is checked only for its effect on the
            ' block remove mode; its remark text is discarded.
            GetUnusedMemberWarning(currSymbol.Parent, Nothing, False, _currentBlockRemoveMode)
        End If

        ' A Let accessor is paired with the Set accessor, and a Set with the Let. A non-Nothing
        ' partner blocks Try/Catch and must also allow Try/Finally.
        propSymbol = Nothing
        If currSymbol.Kind = SymbolKind.PropertyLet Then
            propSymbol = _projectItem.Properties(currSymbol.Parent.Name).SetSymbol
        ElseIf currSymbol.Kind = SymbolKind.PropertySet Then
            propSymbol = _projectItem.Properties(currSymbol.Parent.Name).LetSymbol
        End If

        procInfo = _projectItem.GetProcInfo(currSymbol)

        hasGosubs = False

        If _currentBlockRemoveMode = MigrationMode.Off Then
            If procInfo.HasGosubs AndAlso Not procInfo.HasResumes Then
                If currSymbol.GetBooleanPragma("convertgosubs", False) Then
                    procInfo.HasGosubs = False
                    For Each oldLabel In procInfo.LabelInfos
                        oldLabel.UpdateCanBeConvertedToMethod()
                    Next
                    For Each oldLabel In procInfo.LabelInfos
                        If oldLabel.IsGosubTarget Then
                            If oldLabel.CanBeConvertedToMethod Then
                                oldLabelSuffix = String.Empty
                                If currSymbol.Kind = SymbolKind.PropertyLet Then
                                    oldLabelSuffix = "_Let"
                                End If
                                If currSymbol.Kind = SymbolKind.PropertySet Then
                                    oldLabelSuffix = "_Set"
                                End If
                                oldLabel.MethodName = FormatCode("Gosub_§0_§1§2", currSymbol.Name, oldLabel.Name, oldLabelSuffix)
                                hasGosubs = True
                            Else
                                procInfo.HasGosubs = True
                            End If
                        End If
                    Next
                End If
            End If
        End If

        ' Remaining GOSUBs need a return stack and labels, so Try/Catch is disabled for them.
        If procInfo.HasGosubs Then
            procInfo.CanUseTryCatch = False
        End If

        If currSymbol.Kind <> SymbolKind.Type AndAlso
                    (Not String.IsNullOrEmpty(procInfo.OnErrorLabel) OrElse
                     procInfo.HasOnErrorResumeNext) Then

            If currSymbol.GetBooleanPragma("usetrycatch", False) Then
                If procInfo.HasOnErrorResumeNext Then
                    Dim pr = currSymbol.Pragmas.Search("usetrycatch")
                    If pr Is Nothing OrElse
                            procInfo.GetExecutableLinesCount > CInt(pr.Arguments(1)) Then
                        procInfo.CanUseTryCatch = False
                    End If
                End If

                If procInfo.CanUseTryCatch AndAlso propSymbol Is Nothing Then
                    _methodUsesTryCatch = True

                ElseIf currSymbol.Kind <> SymbolKind.PropertySet Then
                    AppendWarning(VB6WarningID.TransformError)
                End If
            End If
        End If

        ' verifica se é um tratamento de GotFocus em um userControl
        ' VB carrega sucessivamente UserControl.GotFocus-> ChildControl.GotFocus ao escolher alguma
        ' caixa de texto filha
        If _projectItem.RendersAsUserControl AndAlso
                        Regex.IsMatch(outputText, " Handles MyBase\.(GotFocus|LostFocus)\s*$", RegexOptions.IgnoreCase) Then
            ' In a rendered user control, GotFocus and LostFocus handlers exit early when the
            ' control has focusable children.
            localDimStatements &= FormatCode("§tIf MyBase.HasFocusableChildControls() Then Exit Sub§n")
        End If

        ' The stack holds return numbers for the GOSUB dispatcher emitted in ProcessCodeBlockEnd.
        If procInfo.HasGosubs Then
            localDimStatements &= FormatCode("§tDim §0 As New System.Collections.Generic.Stack(Of Integer)§n", ReturnStackName)
        End If

        If currSymbol.IsFunction Then
            localDimStatements &= GenerateReturnValueInitialization(currSymbol)
        End If

        Dim implicitLocals = currSymbol.GetBooleanPragma("declareimplicitvariables", False)
        For Each locSymb In currSymbol.GetLocalSymbols(True)

            localDimStatements &= VBWarning.GetRemarkText(currSymbol, VB6WarningID.ImplicitlyTyped, 1, locSymb.Name)
            If locSymb.IsArray Then
                ConvertSymbolType(locSymb, False, False, False)
                localDimStatements &= ConvertSymbol(locSymb, "§tDim ") & vbNewLine
                procInfo.AddGeneratedVariable(locSymb)

            ElseIf implicitLocals Then
                ' emite Dim para cada variavel implicita no metodo atual.
                Dim str As String = ConvertSymbol(locSymb, "§tDim ")
                Dim defaultValue As String = locSymb.GetDefaultValue(str, True)
                If defaultValue.Length > 0 Then
                    str &= " = " & defaultValue
                End If
                localDimStatements &= str & vbNewLine
                procInfo.AddGeneratedVariable(locSymb)
            End If
        Next

        If currSymbol.IsFunction OrElse currSymbol.Kind = SymbolKind.PropertyGet Then
            localDimStatements &= InitializeReturnValue(currSymbol)
        End If

        ' Under Try/Catch, cleanup only sets the flag so that ProcessCodeBlockEnd emits a Finally.
        ' Otherwise a new Try is opened when both this procedure and any paired accessor allow
        ' Try/Finally.
        If _methodUsesTryCatch Then
            If currSymbol.RequiresVariablesCleanUp Then
                _methodMustCleanup = True
            End If
        ElseIf currSymbol.RequiresVariablesCleanUp AndAlso currSymbol.Kind <> SymbolKind.Type Then
            If procInfo.CanUseTryFinally() AndAlso
                            (propSymbol Is Nothing OrElse
                             _projectItem.GetProcInfo(propSymbol).CanUseTryFinally()) Then

                _methodMustCleanup = True
                ' Disposable variables are declared before the Try so that the Finally block can
                ' still reach them.
                For Each disposVar In currSymbol.GetDisposableChildren
                    localDimStatements &= ConvertSymbol(disposVar, "§tDim ") & vbNewLine
                    procInfo.AddGeneratedVariable(disposVar)
                Next
                localDimStatements &= "§tTry§n"
            Else
                ' Without Try/Finally, a remark is emitted in place of cleanup.
                localDimStatements &= VBWarning.GetRemarkText(currSymbol, VB6WarningID.ObsoleteError, _codeIndentLevel)
            End If
        End If
        If hasGosubs Then
            localDimStatements &= GeneratePendingLocalSymbols(currSymbol, True)
        End If

        ' In remarks output, remark block mode or with the RemarkMethodBody option, the local
        ' declarations are marked as excluded like the body.
        If _outputMode = MigrationMode.Remarks OrElse
                    _currentBlockRemoveMode = MigrationMode.Remarks OrElse
                currSymbol.GetOption("RemarkMethodBody") Then
            localDimStatements = PrefixIgnored(localDimStatements, True, True)
        End If
        outputText &= localDimStatements
    End Sub

    ''' <summary>
    ''' Gathers the default arguments from WriteProperty calls in the WriteProperties sub, then
    ''' resolves each "&lt;DefaultValue(%Name%)&gt; _" placeholder line from them.
    ''' </summary>
    Private Function ProcessDefaultValueAttributes(code As String) As String
        Dim variableName As String
        Dim mc As MatchCollection
        Dim m As Match
        Dim writeCode As String

        Dim ma As Match = Regex.Match(code,
                            "\bSub\s+(UserControl|UserDocument)_WriteProperties\((ByVal|ByRef)?\s*(?<var>\w+)\s+As\s+" &
                            Types.VB6PropertyBag.Name & "\)\r?\n(?<code>.+?)\bEnd Sub\r?\n",
                            RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        ' Without a WriteProperties sub the code is returned unchanged, so the placeholders stay
        ' as they are.
        If Not ma.Success Then
            Return code
        End If

        variableName = ma.Groups("var").Value
        writeCode = vbNewLine & ma.Groups("code").Value
        ' Example: "PropBag.WriteProperty(""Caption"", m_Caption, ""Label1"")" stores the text
        ' ""Label1"" under Caption. Calls without a third argument store nothing.
        mc = Regex.Matches(writeCode, "\n\s*(Call\s+)?" & variableName &
                    "\.WriteProperty\(""(?<prop>\w+)"",\s*\S+(,\s*(?<default>[^)]+))?\)",
                    RegexOptions.IgnoreCase)
        For Each m In mc
            Dim prop = m.Groups("prop").Value
            Dim defVal = m.Groups("default").Value
            ' The first default seen for a property wins, and it persists in
            ' _propertyDefaultValues across calls.
            If defVal.Length > 0 AndAlso
                            Not _propertyDefaultValues.ContainsKey(prop) Then
                _propertyDefaultValues.Add(prop, defVal)
            End If
        Next

        ' Each placeholder line is replaced by the callback, which drops the line continuation.
        Return Regex.Replace(code,
                            "<(?<namespace>System\.ComponentModel\.)?DefaultValue\(%(?<prop>\w+)%\)> _\r?\n",
                            New MatchEvaluator(AddressOf ProcessDefaultValueAttributes_CBK))

    End Function

    Private Function ProcessDefaultValueAttributes_CBK(ma As Match) As String
        Dim prop As String = ma.Groups("prop").Value
        Dim defVal As String

        ' With a known default, the attribute is rewritten with the same namespace prefix and a
        ' newline. An unknown property removes the placeholder line.
        If _propertyDefaultValues.ContainsKey(prop) Then
            Dim namespaceStr As String = ma.Groups("namespace").Value
            defVal = _propertyDefaultValues(prop)
            Return FormatCode("<§0DefaultValue(§1)>§n", namespaceStr, defVal)
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Closes a label method still being written into the separate builder, then restores the saved
    ''' builder. OpenLabel is cleared in every case so that the next method starts without one.
    ''' </summary>
    Private Sub ProcessEndOfSeparateMethod(currSymbol As VBSymbol)
        Dim procInfo = _projectItem.GetProcInfo(currSymbol)

        If procInfo.OpenLabel IsNot Nothing AndAlso
            (_codeBuilder Is _separateMethodCodeBuilder) Then
            EmitCode("End Sub§n§n")
            SetCodeBuilder(_saveCodeBuilder, 1)
            _saveCodeBuilder = Nothing
        End If
        procInfo.OpenLabel = Nothing

    End Sub

End Class
