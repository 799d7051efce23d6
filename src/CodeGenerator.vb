' Turns one VB6 project item into VB.NET source text, held in a set of StringBuilders and counters
' that persist across the whole item. Convert drives the run: it points the output at the class
' builder, emits the file header, converts the item's leading statements, then the class header,
' body statements and footer, and finally post-processes the collected text. Each statement passes
' through ConvertStatement, which turns an exception into a remark followed by the statement's
' original text so the run can continue. Expressions become text through the shared
' ExpressionConverter, and ConvertAssignment rewrites the result for arrays, structures, fonts,
' pictures and default members. GoSub and On GoSub are emulated with generated labels, pushes onto
' a return stack and Select Case dispatch blocks collected in _methodEpilogueCode; warnings gather
' in _pendingWarnings without duplicates.
Imports System.Text
Imports System.Text.RegularExpressions
Imports VBLibrary

Partial Public Class CodeGenerator

    ' nome usado para manipulação interna do valor de retorno de uma função no VB6.

    Private Const ReturnHandlerName As String = "_vb6ReturnHandler"
    ''' <summary>
    ''' Prefix for labels placed after a GoSub that pushes its return point; for example, with an
    ''' empty _labelPrefix and _returnLabelCount at 3 the label is "ReturnLabel_3".
    ''' </summary>
    Private Const ReturnLabelName As String = "ReturnLabel_"
    ''' <summary>
    ''' Name of the stack that ConvertGosub pushes the return-label number onto just before it jumps
    ''' to the target.
    ''' </summary>
    Private Const ReturnStackName As String = "_vb6ReturnStack"
    ''' <summary>
    ''' Prefix for labels placed after a GoSub that needs no push; numbered by _skipLabelCount.
    ''' </summary>
    Private Const SkipLabelName As String = "SkipLabel_"
    Private ReadOnly _classCodeBuilder As StringBuilder
    Private ReadOnly _converter As ExpressionConverter
    Private ReadOnly _generatedLabels As New StringDictionary(Of MigrationMode)
    Private ReadOnly _interfaceCode As New StringBuilder
    ''' <summary>
    ''' When ConvertAssignment finds its target text in this list, it moves that text to
    ''' _needSetDefaultMember.
    ''' </summary>
    Private ReadOnly _needGetDefaultMember As New List(Of String)
    Private ReadOnly _needSetDefaultMember As New List(Of String)
    Private ReadOnly _pendingCodeBuilder As New StringBuilder
    ''' <summary>
    ''' Remark text collected by AppendWarning; text already present anywhere in this buffer is not
    ''' appended again.
    ''' </summary>
    Private ReadOnly _pendingWarnings As New StringBuilder
    Private ReadOnly _project As VBProject
    Private ReadOnly _projectItem As VBProjectItem
    Private ReadOnly _propertyCodeBuilder As New StringBuilder
    Private ReadOnly _propertyDefaultValues As New StringDictionary(Of String)
    Private ReadOnly _separateMethodCodeBuilder As New StringBuilder
    Private ReadOnly _solution As VBSolution
    Private ReadOnly _stringBuilderCandidates As New List(Of VBSymbol)
    Private _classCodeIndex As Integer
    Private _codeBuilder As StringBuilder
    Private _codeIndentLevel As Integer
    Private _currentBlockRemoveMode As MigrationMode = MigrationMode.Off
    Private _hasClassInitialize As Boolean
    Private _ignoreNextStatement As Boolean
    Private _insideSingleLineIf As Boolean
    Private _insideUnreachableCode As Boolean
    ''' <summary>
    ''' Prepended to every label built by ConvertLabel, ConvertGosub and ConvertOnGosub.
    ''' </summary>
    Private _labelPrefix As String = String.Empty
    Private _lastReplaceStatementText As String
    ''' <summary>
    ''' ConvertOnGosub appends its Select Case dispatch blocks here rather than emitting them at the
    ''' point of the statement.
    ''' </summary>
    Private _methodEpilogueCode As String
    Private _methodExitCode As String = String.Empty
    Private _methodMustCleanup As Boolean
    Private _methodUsesTryCatch As Boolean
    ''' <summary>
    ''' Incremented before each use, so the first On GoSub or On GoTo dispatch label is numbered 1.
    ''' </summary>
    Private _onGotoCount As Integer
    Private _outputMode As MigrationMode
    Private _outputModeScope As Integer = -1
    Private _pendingColonDelimiter As Boolean
    Private _pendingIconWarning As Boolean
    Private _remarkMethodBody As Boolean
    ''' <summary>
    ''' Incremented before each use, so the first pushed return label is numbered 1; the same number
    ''' is what gets pushed.
    ''' </summary>
    Private _returnLabelCount As Integer
    Private _saveCodeBuilder As StringBuilder
    Private _saveCodeIndentLevel As Integer
    ''' <summary>
    ''' Incremented before each use for labels that follow a GoSub without a push.
    ''' </summary>
    Private _skipLabelCount As Integer
    Private _startOfUnreachableCode As Boolean
    Private _unreachableCodeStackDepth As Integer

    Private Shared ReadOnly s_appendBlankLineKeywords As String() = {
            "end enum", "end type", "end sub", "end function", "end property"}

    ''' <summary>
    ''' "elseif", "else", "case", "case else", "finally" and "catch" appear in both this list and
    ''' s_incrementIndentKeywords.
    ''' </summary>
    Private Shared ReadOnly s_decrementIndentKeywords As String() = {
            "end enum", "end type", "end sub", "end function", "end property",
            "elseif", "else", "end if", "end select", "case", "case else",
            "end with", "next", "loop", "loop while", "loop until", "wend", "finally",
            "end try", "catch"}

    Private Shared ReadOnly s_incrementIndentKeywords As String() = {
            "enum", "type", "sub", "function",
            "property get", "property let", "property set",
            "if", "elseif", "else", "select case", "case", "case else",
            "with", "for", "for each", "do", "do while", "do until", "while",
            "try", "finally", "catch"}

    ''' <summary>
    ''' Caches the project and solution reached through the item, and creates the
    ''' ExpressionConverter bound to this generator.
    ''' </summary>
    Public Sub New(projectItem As VBProjectItem)
        _projectItem = projectItem
        _project = _projectItem.Project
        _solution = _project.Solution
        _converter = New ExpressionConverter(Me)
        ' Initial capacity is 1.2 times the source length plus 16; for example, 1000 source
        ' characters give 1216.
        _classCodeBuilder = New StringBuilder(CInt(_projectItem.FileText.Length * 1.2 + 16))
    End Sub

    ''' <summary>
    ''' Walks an argument tree recursively. statsUseFields becomes True when any node is a class
    ''' variable or property. statsCallMethods becomes True when any node is a function, sub or
    ''' property that IsMovableVBAMethod rejects, and then that call's direct operands that are
    ''' variables or parameters are added to modifiedSymbols. Both flags are only ever set to True
    ''' here, so the caller must initialise them.
    ''' </summary>
    Private Sub AnalyzeArgument(arg As VBArgument,
                                modifiedSymbols As VBSymbolCollection,
                                ByRef statsUseFields As Boolean,
                                ByRef statsCallMethods As Boolean)
        If arg.Symbol.IsKindOf(SymbolKind.ClassVar, SymbolKind.Property) Then
            statsUseFields = True
        End If

        If arg.Symbol.IsKindOf(SymbolKind.Function, SymbolKind.Sub, SymbolKind.Property) Then
            If Not IsMovableVBAMethod(arg.Symbol) Then
                statsCallMethods = True
                For Each argOperand As VBArgument In arg.Operands
                    Dim symb As VBSymbol = argOperand.Symbol
                    ' A named argument is a ":=" node; its operand at index 1 is the value side,
                    ' and that is the symbol checked.
                    If symb.Name = ":=" Then symb = argOperand.Operands(1).Symbol
                    If symb.IsVariableOrParameter Then
                        modifiedSymbols.AddIfMissing(symb)
                    End If
                Next
            End If
        End If

        ' Recursion visits every operand, including the ones already examined in the loop above.
        For Each subArg As VBArgument In arg.Operands
            AnalyzeArgument(subArg, modifiedSymbols, statsUseFields, statsCallMethods)
        Next
    End Sub

    ''' <summary>
    ''' Adds a warning to an internal list.
    ''' </summary>

    Public Sub AppendWarning(warningID As VB6WarningID, ParamArray args() As Object)
        ' Whether a warning is enabled is decided against the symbol currently on top of the
        ' project item's symbol stack.
        Dim currentSymb As VBSymbol = _projectItem.PeekSymbol()
        If Not VBWarning.CheckWarningIsEnabled(warningID, currentSymb) Then Exit Sub

        Dim text As String = VBWarning.GetRemarkText(Nothing, warningID, 0, args)
        ' Deduplication uses substring containment over the whole buffer, so an identical remark
        ' is kept only once.
        If Not _pendingWarnings.ToString.Contains(text) Then
            _pendingWarnings.Append(text)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when rightName resolves to an event of typeSymb and is not listed in
    ''' invalidEvents; it then also appends any warning the project has registered for that event.
    ''' </summary>
    Private Function CheckEventWithWarning(typeSymb As VBSymbol, rightName As String, ParamArray invalidEvents() As String) As Boolean
        Dim ev As VBSymbol = typeSymb.Symbols(rightName)
        ' A lookup by name can return a member of another kind with the same name, so the code
        ' falls back to a linear scan for a symbol whose kind is Event.
        If ev IsNot Nothing AndAlso ev.Kind <> SymbolKind.Event Then
            ev = Nothing
            For Each cev As VBSymbol In typeSymb.Symbols
                If cev.Name = rightName AndAlso cev.Kind = SymbolKind.Event Then
                    ev = cev
                    Exit For
                End If
            Next
        End If

        If ev Is Nothing OrElse Functions.IsAnyOf(rightName, invalidEvents) Then
            Return False
        End If

        Dim warning As VB6WarningID
        If _project.SymbolWithWarnings.TryGetValue(ev, warning) Then
            AppendWarning(warning)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Forces each parameter that is not already ByVal to be ByVal. If such a parameter is assigned
    ''' in the method body, a remark is added to warnings: for ByRefParameterInPropertyGet this
    ''' applies to every parameter, and for other warning IDs the last parameter is skipped. When
    ''' propSymbol is given, optional parameters are compared by position with propSymbol's and a
    ''' mismatch remark is added if their default values differ.
    ''' </summary>
    Private Sub CheckPropertyParameters(
            symbol As VBSymbol,
            warningId As VB6WarningID,
            ByRef warnings As String,
            Optional propSymbol As VBSymbol = Nothing)

        For index As Integer = 0 To symbol.ParametersCount - 1
            Dim param As VBSymbol = symbol.Symbols(index)
            If Not param.TestModifiers(SymbolModifiers.ByVal) Then
                param.ClearModifiers(SymbolModifiers.ByRef)
                param.SetModifiers(SymbolModifiers.ByVal)
                If warningId = VB6WarningID.ByRefParameterInPropertyGet OrElse param IsNot symbol.LastParameter Then
                    If param.IsAssigned() Then
                        warnings &= VBWarning.GetRemarkText(
                            symbol, warningId, 2, param.Name)
                    End If
                End If
            End If
            If propSymbol IsNot Nothing AndAlso param.IsOptionalParameter Then
                ' Parameters are matched by index, so propSymbol is expected to have a symbol at
                ' every index this loop reaches.
                Dim propParam As VBSymbol = propSymbol.Symbols(index)
                ' Object.Equals treats two Nothing values as equal, so two missing defaults do not
                ' trigger a mismatch.
                If Not Object.Equals(param.Value, propParam.Value) Then
                    warnings &= VBWarning.GetRemarkText(symbol, VB6WarningID.OptionalParameterValueMismatch, 2, param.Name)
                End If
            End If
        Next
    End Sub

    Public Function Convert() As String
        ' The target builder must be set before any header is emitted.
        SetCodeBuilder(_classCodeBuilder, 0)
        GenerateFileHeader()
        ' Pushing the item's symbol makes PeekSymbol in AppendWarning and ConvertStatement resolve
        ' to this item while its statements are converted; the pop after the footer restores the
        ' stack.
        _projectItem.PushSymbol(_projectItem.Symbol, True)
        _projectItem.WithStack.Clear()
        For statIndex As Integer = 0 To _projectItem.BeforeStatements.Count - 1
            ConvertStatement(_projectItem.BeforeStatements, statIndex)
        Next
        GenerateClassHeader()
        For statIndex As Integer = 0 To _projectItem.Statements.Count - 1
            ConvertStatement(_projectItem.Statements, statIndex)
            ' Called once per statement with the current index.
            ParseHelpers.CheckEscapeKeyIsPressed(statIndex)
        Next
        GenerateClassFooter()
        _projectItem.PopSymbol()

        ' An excluded item yields only a single remark line; the converted text is discarded.
        If _projectItem.MustBeExcluded Then
            Return OutputCode.FormatCode("' §t** Esse arquivo não será incluído no projeto convertido **§n")
        Else
            Dim code As String = TranslateHelpers.PostProcessCode(
                GetCodeText(), _projectItem.Symbol, False, False)
            ' Only items that render as a user control receive the default-value attribute pass.
            If _projectItem.RendersAsUserControl Then
                code = ProcessDefaultValueAttributes(code)
            End If
            Return code
        End If
    End Function

    ''' <summary>
    ''' Converts both sides, then rewrites the text case by case. formatMask receives the target as
    ''' §0 and the value as §1; the special cases after the first group run only when the mask is
    ''' exactly "§0 = §1".
    ''' </summary>
    Private Function ConvertAssignment(statement As VBStatement,
                                       argKind As ArgumentKind,
                                       formatMask As String) As String
        Dim leftArg As VBArgument = statement.Arguments(0)
        Dim rightArg As VBArgument = statement.Arguments(1)
        Dim leftText As String = ConvertExpression(leftArg, argKind)
        Dim rightText As String = ConvertExpression(rightArg, argKind)

        ' A target wrapped as AutoNew6(name) around a plain identifier is unwrapped; for example,
        ' "AutoNew6(obj)" becomes "obj".
        Dim textMatch As Match = Regex.Match(leftText,
                                             "^AutoNew6\((?<var>[\p{L}\d_]+)\)$",
                                             RegexOptions.IgnoreCase)
        If textMatch.Success Then
            leftText = textMatch.Groups("var").Value
        End If

        ' Substring(4) keeps the text from the opening parenthesis onward, so "Mid6(s, 2, 1)"
        ' becomes "Mid(s, 2, 1)".
        If leftText.StartsWith("Mid6(", StringComparison.Ordinal) Then
            leftText = "Mid" & leftText.Substring(4)
        End If

        ' Follows "." nodes down their right operand. leftNode ends on the final member, and
        ' leftSymb ends on the left operand of the last "." node visited.
        Dim leftNode As VBArgument = leftArg
        Dim leftSymb As VBSymbol = leftNode.Symbol
        While leftNode.Symbol.Name = "."
            leftSymb = leftNode.Operands(0).Symbol
            leftNode = leftNode.Operands(1)
        End While
        ' An assignment to a member of a With block starts from the With placeholder, so the
        ' object is taken from the rightmost operand of the innermost With expression.
        If leftSymb Is VBSymbols.WithSymbol Then
            Dim withStatement As VBArgument = _projectItem.WithStack.Peek()
            leftSymb = withStatement.GetRightmostOperand().Symbol
        End If

        leftSymb.EvalTypeSymbol(_projectItem)
        Dim leftRightSymb As VBSymbol = leftArg.GetRightmostOperand().Symbol
        Dim rightRightSymb As VBSymbol = rightArg.GetRightmostOperand().Symbol
        Dim resultCode As String
        ' For a Set statement, the kind argument is added to the target: "p" becomes
        ' "p(<kind>.Set)" and "p(1)" becomes "p(1, <kind>.Set)".
        If leftRightSymb.MustPreserveAssignmentKind Then
            If statement.CodeText.StartsWith("Set ", StringComparison.OrdinalIgnoreCase) Then
                Dim kindSet As String = Types.PropertyAssignmentKind.Name & ".Set"
                Dim partialRegex As New Regex("\)\s*$")
                If Not partialRegex.IsMatch(leftText) Then
                    leftText &= OutputCode.FormatCode("(§0)", kindSet)
                Else
                    leftText = partialRegex.Replace(leftText,
                                                    ", " & kindSet & ")")
                End If
            ElseIf argKind = ArgumentKind.Scalar _
                AndAlso rightRightSymb.IsDefaultMember _
                AndAlso rightText.ContainsChar("."c) Then
                ' A scalar read of a default member drops the trailing ".Member" unless the source
                ' statement itself ends with that member. For example, converting "x = obj" may
                ' give "obj.Value", which is cut back to "obj". The backslash prefix escapes the
                ' dot in the suffix pattern.
                textMatch = Regex.Match(rightText, "\.\w+\s*$")
                If textMatch.Success Then
                    Dim suffix As String = textMatch.Value.TrimEnd()
                    Dim suffixRegex As New Regex("\" & suffix & "\s*$", RegexOptions.IgnoreCase)
                    If Not suffixRegex.IsMatch(statement.CodeText) Then
                        rightText = Regex.Replace(rightText, "\.\w+\s*$", String.Empty)
                    End If
                End If
            End If
        End If

        rightText = _converter.ConvertAssignmentValue(rightText, argKind, rightArg, leftRightSymb, leftArg)
        resultCode = OutputCode.FormatCode(formatMask, leftText, rightText)
        ' CloneArray6 wraps the value when both sides are arrays, or when one side is an array and
        ' the other is a Variant that is not a VB6 variant. The wrap is skipped when either side's
        ' rightmost node has operands, such as an index or call, or when the text already ends
        ' with ")".
        If Not resultCode.EndsWithChar(")"c) AndAlso
           (leftRightSymb.IsArray AndAlso rightRightSymb.IsArray _
            OrElse leftRightSymb.IsArray AndAlso Not rightRightSymb.IsArray AndAlso rightRightSymb.IsVariant AndAlso Not rightRightSymb.IsVB6Variant _
            OrElse Not leftRightSymb.IsArray AndAlso leftRightSymb.IsVariant AndAlso Not leftRightSymb.IsVB6Variant AndAlso rightRightSymb.IsArray) AndAlso
           leftArg.GetRightmostOperand().Operands.Count = 0 AndAlso
           rightArg.GetRightmostOperand().Operands.Count = 0 Then
            resultCode = OutputCode.FormatCode(formatMask, leftText, "CloneArray6(" & rightText & ")")

        ElseIf rightArg.Symbol.IsUDTRequiringCloning(_projectItem) Then
            ' adiciona uma chamada para o método Clone() quando for criada uma atribuição
            ' a partir de uma variável de struct.
            resultCode = OutputCode.FormatCode(formatMask, leftText, rightText & _
                                ".Clone()")

        ElseIf leftNode.Symbol.NetType IsNot Nothing AndAlso
            Types.Image.IsAssignableFrom(leftNode.Symbol.NetType) AndAlso
            _pendingIconWarning Then

            If Not resultCode.EndsWith(".ToBitmap()", StringComparison.Ordinal) Then
                resultCode &= ".ToBitmap()"
            End If
            _pendingIconWarning = False

        ElseIf _pendingIconWarning AndAlso
                leftNode.Symbol.NetType Is Types.Icon Then
            _pendingIconWarning = False
        ElseIf leftNode.Symbol.TypeSymbol IsNot Nothing AndAlso
               leftNode.Symbol.TypeSymbol.Kind = SymbolKind.Form AndAlso
               leftNode.Symbol.TestModifiers(SymbolModifiers.DefaultInstance) AndAlso
               Regex.IsMatch(resultCode, "\s*(\w+)\s*=\s*New\s+\k<1>(\(\))?\s*",
                               RegexOptions.IgnoreCase) Then
            ' "Form2 = New Form2" -> "Form2 = Nothing"
            AppendWarning(VB6WarningID.UnneededIntermediateAssignment)
            ' Assigning "New FormN" to a default-instance form of the same name is replaced by
            ' setting that form to Nothing, with a warning.
            resultCode = OutputCode.FormatCode("§0 = Nothing", leftNode.Symbol.NetName)

        ElseIf leftNode.Symbol.Name = "ActiveConnection" _
            AndAlso statement.Keyword <> "set" _
            AndAlso leftNode.Symbol.Parent IsNot Nothing _
            AndAlso Functions.IsAnyOf(leftNode.Symbol.Parent.FullName, "ADODB.Recordset") Then
            ' Only a String or Variant value is rewritten, and only when the ADO library is not
            ' used; for example, "rs.ActiveConnection = s" becomes "rs.let_ActiveConnection(s)".
            If Functions.IsAnyOf(rightArg.GetRightmostOperand().Symbol.TypeName, "String", "Variant") _
                AndAlso Not TranslateHelpers.UsesADOLibrary Then
                resultCode = OutputCode.FormatCode("§0(§1)", leftText.Replace(".ActiveConnection", ".let_ActiveConnection"), rightText)
            End If
        End If

        ' Callers passing any other mask get the text at this point, without the Nothing, Me,
        ' default-member, font, picture and variant handling below.
        If formatMask <> "§0 = §1" Then
            Return resultCode
        End If

        If argKind = ArgumentKind.Object AndAlso
            rightText = "Nothing" AndAlso
            leftNode.Symbol.TypeSymbol.IsDisposable AndAlso
            leftNode.Symbol.GetEnumPragma("autodispose", ThreeValueMode.No) <> ThreeValueMode.No Then
            Return OutputCode.FormatCode("SetNothing6(§0)", leftText)
        ElseIf Regex.IsMatch(resultCode, "^\s*Me\s*=\s*Nothing\s*$", RegexOptions.IgnoreCase) Then
            If VBWarning.CheckWarningIsEnabled(VB6WarningID.AssignmentToMe, _projectItem.PeekSymbol) Then
                AppendWarning(VB6WarningID.AssignmentToMe)
                Return "' EXCLUIDO: " & resultCode
            Else
                Return String.Empty
            End If

        ElseIf TranslateHelpers.GetDefaultMemberArgument(leftText) IsNot Nothing Then
            Dim expr As String = TranslateHelpers.GetDefaultMemberArgument(leftText)
            If ParseHelpers.IsIdentifierName(expr) AndAlso
                TranslateHelpers.IsSpecialConstant(rightText) Then
                Return OutputCode.FormatCode("§0 = §1", expr, rightText)
            Else
                ' The target is turned into a setter call: the first character is replaced by "S"
                ' and the closing parenthesis by ", value)", the same scheme shown for
                ' GetFontWeight6 below.
                Return OutputCode.FormatCode("S§0, §1)", Functions.DeleteFromEnd(leftText.Substring(1), 1), rightText)
            End If

        ElseIf _needGetDefaultMember.Contains(leftText) Then
            _needGetDefaultMember.Remove(leftText)
            _needSetDefaultMember.Add(leftText)
        ElseIf leftSymb.IsGdiFont Then
            Dim netName As String = leftNode.Symbol.NetName
            ' For these font properties the owner text is used: "Text1.Font.Bold = True" becomes
            ' "FontChangeBold6(Text1.Font, True)". A target like ".Bold" inside a With block
            ' leaves an empty owner, which is then taken from WithTextStack.
            If Functions.IsAnyOf(netName,
                "Name", "Size", "GdiCharSet", "Bold", "Italic", "Underline", "Strikeout") Then
                leftText = leftText.Substring(0, leftText.LastIndexOf("."c))
                If leftText.Length = 0 Then leftText = _projectItem.WithTextStack.Peek()
                Return OutputCode.FormatCode("FontChange§06(§1, §2)", netName, leftText, rightText)
            ElseIf leftText.StartsWith("GetFontWeight6(", StringComparison.Ordinal) Then
                ' "GetFontWeight6(f)" assigned 700 becomes "SetFontWeight6(f, 700)".
                resultCode = OutputCode.FormatCode("S§0, §1)", Functions.DeleteFromEnd(leftText.Substring(1), 1), rightText)
            End If
        ElseIf leftText.StartsWith("GetPictureHandle6(", StringComparison.Ordinal) AndAlso
               rightText.StartsWith("GetPictureHandle6(", StringComparison.Ordinal) Then
            ' When both sides are GetPictureHandle6 calls, both wrappers are removed and the inner
            ' expressions are assigned directly.
            Dim leftMatch As Match = Regex.Match(leftText, "^GetPictureHandle6\((?<arg>.+?)\)$", RegexOptions.IgnoreCase)
            Dim rightMatch As Match = Regex.Match(rightText, "^GetPictureHandle6\((?<arg>.+?)\)$", RegexOptions.IgnoreCase)
            If leftMatch.Success AndAlso rightMatch.Success Then
                resultCode = OutputCode.FormatCode("§0 = §1", leftMatch.Groups("arg").Value,
                                                              rightMatch.Groups("arg").Value)
            End If
            Return resultCode

        Else

            ' O RHS pode ser uma variante que será capturada diretamente. Nesse
            ' caso, é preciso converter para adicionar "Value" ao final.
            If rightRightSymb.IsVB6Variant AndAlso Not leftRightSymb.IsVB6Variant AndAlso
            (Not leftRightSymb.IsScalar OrElse leftNode.IsArray) AndAlso
            (leftRightSymb.TypeSymbol Is Nothing OrElse
             Not leftRightSymb.TypeSymbol.SupportsVariantConversion) Then

                TranslateHelpers.AppendValueSuffix(resultCode)
                Return resultCode
            End If

            ' With differing type names, the assignment may be redirected to the target type's
            ' default member. This is tried only when that member resolves, is not typed Object
            ' and takes no parameters.
            If rightRightSymb.TypeSymbol IsNot Nothing AndAlso
               leftRightSymb.TypeSymbol IsNot Nothing AndAlso
               rightRightSymb.TypeSymbol.Name <> leftRightSymb.TypeSymbol.Name Then

                ' se ambos forem Picture, não precisa acessar a propriedade Picture
                If rightRightSymb.IsStdPicture(True) AndAlso
                   leftRightSymb.IsStdPicture(True) Then
                    Return resultCode
                End If

                ' se ambos forem Font, não precisa acessar a propriedade Font
                If rightRightSymb.IsGdiFont AndAlso
                   leftRightSymb.IsGdiFont Then
                    Return resultCode
                End If
                Dim leftDefaultSymb As VBSymbol = leftRightSymb.TypeSymbol.GetDefaultSymbol()
                If leftDefaultSymb Is Nothing Then Return resultCode
                If leftDefaultSymb.EvalTypeSymbol(_projectItem) Is Nothing Then Return resultCode
                If leftDefaultSymb.TypeSymbol.Name = "Object" Then Return resultCode
                If leftDefaultSymb.ParametersCount <> 0 Then Return resultCode

                ' Example: a target whose default member is Text and a compatible string value
                ' give "lbl.Text = s".
                If leftDefaultSymb.IsAssignableFrom(rightRightSymb, argKind) Then
                    Return OutputCode.FormatCode("§0.§1 = §2",
                                                 leftText, leftDefaultSymb.NetName, rightText)
                End If
                ' Otherwise the value's own parameterless default member is used on both sides,
                ' for example "a.Text = b" becoming "a.Text = b.Text"; the suffix is not added
                ' twice.
                Dim rightDefaultSymb As VBSymbol = rightRightSymb.TypeSymbol.GetDefaultSymbol()
                If rightDefaultSymb IsNot Nothing AndAlso
                   rightDefaultSymb.ParametersCount = 0 AndAlso
                   rightDefaultSymb.EvalTypeSymbol(_projectItem) IsNot Nothing AndAlso
                   leftDefaultSymb.TypeSymbol.Name <> "Object" AndAlso
                   leftDefaultSymb.IsAssignableFrom(rightDefaultSymb, argKind) Then
                    resultCode = OutputCode.FormatCode("§0.§1 = §2",
                                                       leftText, leftDefaultSymb.NetName, rightText)
                    If Not resultCode.EndsWith("." & rightDefaultSymb.NetName, StringComparison.Ordinal) Then
                        resultCode &= "." & rightDefaultSymb.NetName
                    End If

                End If
            End If
        End If

        Return resultCode
    End Function

    Private Function ConvertExpression(arg As VBArgument,
                                       Optional argKind As ArgumentKind = ArgumentKind.Scalar) As String
        Dim result As String = _converter.ConvertArgument(arg, argKind)
        ' Only ConvertExpression maps MyBase to Me; ConvertExpressions passes the converter output
        ' through unchanged.
        If result = "MyBase" Then
            result = "Me"
        End If
        Return result
    End Function

    Private Function ConvertExpressions(statement As VBStatement,
                                        Optional argKind As ArgumentKind = ArgumentKind.Scalar) As String()
        Dim result As New List(Of String)
        For Each arg As VBArgument In statement.Arguments
            result.Add(_converter.ConvertArgument(arg, argKind))
        Next
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' "{all}" is replaced by all converted arguments joined with ", ", for example "a, b";
    ''' positional markers are then filled by FormatCode from the same array.
    ''' </summary>
    Private Function ConvertFormatExpressions(formatMask As String,
                                              statement As VBStatement,
                                              Optional argKind As ArgumentKind = ArgumentKind.Scalar) As String
        Dim result As String() = ConvertExpressions(statement, argKind)
        If formatMask.IndexOf("{all}") >= 0 Then
            formatMask = formatMask.Replace("{all}", String.Join(", ", result))
        End If
        Return OutputCode.FormatCode(formatMask, result)
    End Function

    ''' <summary>
    ''' Emits a jump to targetLabel followed by a fresh label for the return point, and hands that
    ''' label back through returnLabel. With pushRequired the return number is pushed first, giving
    ''' roughly "_vb6ReturnStack.Push(1): GoTo target", then "ReturnLabel_1:" on its own line.
    ''' Without it, a SkipLabel is used and nothing is pushed. statIndex is ByRef because a
    ''' statement sharing the line is consumed here.
    ''' </summary>
    Public Function ConvertGosub(ByRef statIndex As Integer, targetLabel As String,
                   pushRequired As Boolean,
                   Optional ByRef returnLabel As String = Nothing) As String

        Dim statement As VBStatement = _projectItem.Statements(statIndex)
        Dim sb As New StringBuilder
        ' chamadas normais de GoSub: guarda o return label para
        ' usar a instrução Push, pois será possível retornar
        ' de diversos pontos diferentes
        If pushRequired Then
            ' A "next" entry on the code-block stack adds the CodeIsUnreachable warning.
            If _projectItem.CodeBlockStack.Contains("next") Then
                AppendWarning(VB6WarningID.CodeIsUnreachable)
            End If
            _returnLabelCount += 1
            returnLabel = OutputCode.FormatCode("§0§1§2",
                                                _labelPrefix,
                                                ReturnLabelName,
                                                _returnLabelCount)
            OutputCode.AppendCode(sb, "§0.Push(§1): ", ReturnStackName, _returnLabelCount)
        Else
            ' se for GoSubs redundantes, evita usar Push: o retorno ocorrerá em
            ' uma das linhas seguintes.
            _skipLabelCount += 1
            returnLabel = OutputCode.FormatCode("§0§1§2",
                                                _labelPrefix,
                                                SkipLabelName,
                                                _skipLabelCount)
        End If
        RegisterGeneratedLabel(returnLabel)

        OutputCode.AppendCode(sb, "GoTo §0", targetLabel)
        ' A space delimiter means another statement follows on the same source line; its text is
        ' copied verbatim after the GoTo, and statIndex is advanced so the caller does not convert
        ' it again.
        If statement.Delimiter = " " Then
            statIndex = statIndex + 1
            OutputCode.AppendCode(sb, " §0", _projectItem.Statements(statIndex).Text.TrimEnd())
        End If
        If _insideSingleLineIf AndAlso statement.Delimiter <> vbNewLine Then
            AppendWarning(VB6WarningID.GosubInsideSingleLineIf, returnLabel)
        End If
        AppendWarning(VB6WarningID.ReviewSkippedCode)
        OutputCode.AppendCode(sb, "§n§0:§n", returnLabel)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the bounds text of an array declaration from indices read as (lower, upper) pairs,
    ''' stepping by 2. The output form depends on the symbol: with UseVB6Array or forceCommas it is
    ''' "lo, hi"; with a zero lower bound it is "hi"; with shifted bounds it is the shifted upper
    ''' bound; otherwise it is "lo To hi".
    ''' </summary>
    Private Function ConvertIndices(symbol As VBSymbol,
                                    forceCommas As Boolean,
                                    Optional indices() As VBArgument = Nothing) As String

        If indices Is Nothing Then
            Const defaultBounds As Integer = 0
            Dim arrayRank As Integer = symbol.GetArrayRankPragma(defaultBounds)

            If symbol.IsUnitializedArray Then

                ' gera ",,," etc. com base no valor de rank
                If arrayRank <= 0 Then arrayRank = CInt(symbol.Value)
                Return New String(","c, (arrayRank - 1))
            End If

            indices = symbol.ArrayIndices
            If (indices Is Nothing OrElse indices.Length = 0) AndAlso
            arrayRank > 0 Then

                Return New String(","c, (arrayRank - 1))
            End If

            If indices Is Nothing Then
                Return String.Empty
            End If
        End If

        Dim useBaseZero As Boolean = symbol.TestModifiers(SymbolModifiers.UseZeroLBound)
        If Not useBaseZero AndAlso symbol.IsVariant AndAlso
        symbol.GetEnumPragma("arraybounds", ArrayBoundsOptions.Unchanged) =
        ArrayBoundsOptions.ForceZero Then useBaseZero = True
        Dim mustShift As Boolean = symbol.TestModifiers(SymbolModifiers.UseShiftedBounds)

        Dim result As String = String.Empty
        For index As Integer = 0 To indices.Length - 1 Step 2
            If index > 0 Then result &= ", "

            Dim leftText As String = ConvertExpression(indices(index))
            Dim rightText As String = ConvertExpression(indices(index + 1))
            If Not symbol.TestModifiers(SymbolModifiers.UseVB6Array) Then
                If useBaseZero Then
                    leftText = "0"
                End If
            End If

            Dim lowerBoundIsZero As Boolean = IsNumeric(leftText) AndAlso CInt(leftText) = 0
            If symbol.TestModifiers(SymbolModifiers.UseVB6Array) OrElse
            forceCommas Then
                result &= OutputCode.FormatCode("§0, §1", leftText, rightText)
            ElseIf lowerBoundIsZero Then
                result &= rightText
            ElseIf mustShift Then
                If Not lowerBoundIsZero Then
                    ' Shifted bounds keep the element count: "2" and "10" give "8", "1" and "n"
                    ' give "n - 1", "-1" and "n" give "n + 1", and "k" and "n" give "n - (k)".
                    If IsNumeric(leftText) AndAlso IsNumeric(rightText) Then
                        ' ajusta ambos: fazendo a diferença
                        rightText = CStr(CInt(rightText) - CInt(leftText))
                    ElseIf IsNumeric(leftText) AndAlso CInt(leftText) > 0 Then
                        ' mantém o limite superior e subtrai do inferior
                        rightText &= " - " & leftText
                    ElseIf IsNumeric(leftText) AndAlso CInt(leftText) < 0 Then
                        ' mantém o limite superior e soma do inferior
                        rightText &= " + " & CStr(-CInt(leftText))
                    Else
                        ' mantém o limite superior e soma o valor negado
                        rightText &= " - (" & leftText & ")"
                    End If
                End If
                result &= rightText
            Else
                result &= OutputCode.FormatCode("§0 To §1", leftText, rightText)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' For example, "a£b" becomes "a_b" before the prefix is added; the prefixed name is renamed if
    ''' it is a reserved word.
    ''' </summary>
    Private Function ConvertLabel(labelName As String) As String
        ' remove chars invalid between valid chars
        labelName = labelName.Replace("£"c, "_"c)

        ' adjust for prefix and reserved words
        Return TranslateHelpers.RenameIfReserved(_labelPrefix & labelName, True)
    End Function

    ''' <summary>
    ''' The first argument is the selector and the rest are target labels. The statement becomes a
    ''' GoTo to a dispatch label such as "OngosubTarget_1" through ConvertGosub, whose return label
    ''' doubles as the exit. The Select Case placed under that label goes to the index-th label for
    ''' values 1 to n; the remaining values up to 255, including 0 and negatives, go to the exit,
    ''' and larger values raise error 5. That block is appended to _methodEpilogueCode.
    ''' </summary>
    Public Function ConvertOnGosub(ByRef statIndex As Integer, pushRequired As Boolean) As String

        Dim statement As VBStatement = _projectItem.Statements(statIndex)
        Dim keyWord As String = If(pushRequired, "gosub", "goto")
        Dim argText As String = ConvertExpression(statement.Arguments(0))
        _onGotoCount += 1
        Dim dispatchLabel As String = OutputCode.FormatString(
                            "§0On§1Target_§2", _labelPrefix,
                            keyWord, _onGotoCount)
        Dim exitLabel As String = Nothing
        Dim blockCode As String = ConvertGosub(statIndex, dispatchLabel, pushRequired, exitLabel)
        Dim builder As New StringBuilder
        OutputCode.AppendCode(builder, "§0:§nSelect Case §1§n", dispatchLabel, argText)
        For index As Integer = 1 To statement.Arguments.Count - 1
            Dim labelText As String = ConvertLabel(statement.Arguments(index).Symbol.Name)
            OutputCode.AppendCode(builder, "§tCase §0: GoTo §1§n", index, labelText)
        Next
        OutputCode.AppendCode(builder,
                        "§tCase Is <= 0, Is <= 255: GoTo §0§n", exitLabel)
        OutputCode.AppendCode(builder, "§tCase Else: Err.Raise(5)§n")
        OutputCode.AppendCode(builder, "End Select§n")
        _methodEpilogueCode &= builder.ToString()
        Return blockCode
    End Function

    ''' <summary>
    ''' Rethrows a UserCanceledException so that a cancel stops the whole run. Any other exception
    ''' emits a ConversionFailed remark followed by the statement's original text and delimiter, so
    ''' the output stays in order and conversion continues with the next statement.
    ''' </summary>
    Private Sub ConvertStatement(statements As List(Of VBStatement), ByRef statIndex As Integer)
        Try
            ConvertStatementCore(statements, statIndex)

        Catch ex As UserCanceledException
            Throw

        Catch ex As Exception
            If VB6SpecialMethods.ConditionalBreak(2) Then
                Debugger.Break()
            End If
            Dim currentSymb As VBSymbol = _projectItem.PeekSymbol()
            Dim warningText As String = VBWarning.GetRemarkText(currentSymb, VB6WarningID.ConversionFailed, 0)
            EmitCode(warningText)
            Dim statement As VBStatement = statements(statIndex)
            EmitCode("§0§1", statement.CodeText, statement.Delimiter)
        End Try
    End Sub

End Class
