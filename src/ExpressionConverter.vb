Imports System.Text.RegularExpressions
Imports VBLibrary
Imports VBUtility
Imports System.Reflection
Imports VBMigration.TranslateHelpers


Public Class ExpressionConverter
    Private ReadOnly _argumentStack As New Stack(Of VBArgument)
    Private ReadOnly _codeGenerator As CodeGenerator
    Private ReadOnly _project As VBProject
    Private ReadOnly _projectItem As VBProjectItem

    Sub New(ByVal generator As CodeGenerator)
        _codeGenerator = generator
        _projectItem = generator.ProjectItem
        _project = generator.Project
    End Sub

    ' Checks if the code is possibly expecting a byref argument, in which case a simpler class field
    ' could need to be assigned to a temporary local variable before being passed as argument
    Private Function CanBePassedByReference(ByVal argText As String) As Boolean
        ' Texts matched here cannot name a writable variable: Me, a New expression, a
        ' parenthesized expression, a conversion or helper call, a literal or a special constant,
        ' or an expression with an arithmetic or "&" operator. True means the text may be a field
        ' or variable that a byref parameter could write back to.
        If Regex.IsMatch(argText, "^(Me|New .*|\(.*\))$", RegexOptions.IgnoreCase) Then Return False
        If Regex.IsMatch(argText, "^(ByVal6|CByte|CBool6?|CShort|CInt|CSng|CDbl6?|CDate6?|" _
                & "CStr|CVar6|Int|Abs6|Math\..+|VB\..+|Left6?|Right6?|Mid6?|Val6?|IIf6?|Int6?|Fix|ToOleColor6|FromOleColor6|" _
                & "DateToDouble6|DoubleToDate6|BitmapToIcon6|ByteArrayToString6|StringToByteArray6)\(", RegexOptions.IgnoreCase) Then Return False
        If IsAnyOf(argText, String.Empty, "False", "True") OrElse
           IsSpecialConstant(argText) Then Return False

        Dim tokens As String() = ParseHelpers.GetTokens(argText, False)
        If ParseHelpers.FindToken(tokens, 0, "+", "-", "*", "/", "\", "&") >= 0 Then Return False

        Return True
    End Function

    Private Function CheckMissingGetDefaultMember(ByVal symbol As VBSymbol, ByVal argText As String) As Boolean
        If Not symbol.RequiresDefaultMemberSupport(True) Then Return False

        Dim wrappedArgText As String = WrapGetDefaultMember(argText)
        ' An unchanged result means the text needs no wrapper, and empty text is never recorded.
        If wrappedArgText = argText OrElse argText.Length = 0 Then Return False

        ' The loop runs backwards because entries are removed while iterating. Stored texts are
        ' compared with their brackets removed, for example "[x]" against "x".
        For i As Integer = _codeGenerator.NeedGetDefaultMember.Count - 1 To 0 Step -1
            If argText.EndsWith(DeleteDelimiters(_codeGenerator.NeedGetDefaultMember(i), "["c, "]"c), StringComparison.Ordinal) Then
                ' Avoid wrapping something like "f.Column(1)" with GetDefaultMember6 if the text ends 
                ' with the same pattern as another one to be wrapped, as in "f.CellValue(f.Column(1), ...)" 
                _codeGenerator.NeedGetDefaultMember.RemoveAt(i)
            End If
        Next

        _codeGenerator.NeedGetDefaultMember.Add(argText)
        Return True
    End Function

    Public Sub CoerceSpecialTypes(ByRef argText As String, ByVal arg As VBArgument, ByRef argType As String)
        ' OLE colors must be translated to ints and handled with the ToOleColor helper
        Dim argSymb As VBSymbol = arg.GetRightmostOperand.Symbol
        ' OLE colors and .NET Color values are passed as int through the ToOleColor helper.
        If argSymb.TypeName = "OLE_COLOR" OrElse argSymb.NetType Is Types.Color Then
            argText = WrapArgumentText("§h.ToOleColor", argText)
            argType = "int"
        End If
    End Sub

    Public Function ConvertArgument(ByVal mainArg As VBArgument,
                                    Optional ByVal argKind As ArgumentKind = ArgumentKind.Scalar,
                                    Optional ByRef wrapperMethodName As String = Nothing,
                                    Optional ByVal baseArg As VBArgument = Nothing) As String
        Dim currentSymb As VBSymbol = _projectItem.PeekSymbol
        Dim baseSymb As VBArgument = Nothing
        ' baseSymb is the argument being converted one level up, or Nothing at top level. The
        ' wrapper-method and module-qualification checks below read it to see whether this
        ' argument is the right side of a "." expression.
        If _argumentStack.Count > 0 Then baseSymb = _argumentStack.Peek()
        _argumentStack.Push(mainArg)

        Dim argSymb As VBSymbol = mainArg.Symbol
        Dim argText As String = String.Empty
        If argSymb.IsKindOf(SymbolKind.Literal, SymbolKind.Const) Then
            argText = ConvertLiteralText(If(argSymb.Kind = SymbolKind.Literal, argSymb.Name, argSymb.NetName))
            If argSymb.Kind = SymbolKind.Const Then
                argText = ProjectItemPrefixToSolveTypeAmbiguity(argSymb) & argText
            End If

        ElseIf argSymb.Kind = SymbolKind.Label Then
            argText = argSymb.NetName

        ElseIf argSymb.Kind = SymbolKind.WithOperator Then
            argText = String.Empty

        ElseIf argSymb.Kind = SymbolKind.EnumItem Then
            argText = RenameEnum(argSymb.NetName)
            If currentSymb IsNot argSymb.Parent Then
                ' if the enum type has a VB6TranslateAttribute that maps it to another type,
                ' reference the mapped type instead
                Dim parentType As Type = TryCast(argSymb.Parent.Value, Type)
                If parentType IsNot Nothing Then
                    Dim transAttr As VB6TranslateAttribute = GetCustomAttribute(Of VB6TranslateAttribute)(parentType)
                    If transAttr IsNot Nothing AndAlso transAttr.EnumMappingType IsNot Nothing Then
                        ' Enum.Parse throws if the enum has no member with this name. When the
                        ' mapped enum has a member with the same numeric value it is named
                        ' directly; otherwise the value is cast, for example "CType(3,
                        ' MappedType)".
                        Dim value As Integer = CInt([Enum].Parse(parentType, argSymb.Name))
                        Dim enumMapName As String = [Enum].GetName(transAttr.EnumMappingType, value)
                        ' This path returns early, so it pops the stack here. Every exit from
                        ' ConvertArgument must pop exactly once, or later calls would see a stale
                        ' enclosing argument in baseSymb.
                        _argumentStack.Pop()
                        If enumMapName IsNot Nothing Then
                            Return FormatCode("§0.§1", TranslateNetType(transAttr.EnumMappingType, Nothing), enumMapName)
                        Else
                            Return FormatCode("CType(§0, §1)", value, TranslateNetType(transAttr.EnumMappingType, Nothing))
                        End If
                    End If
                End If

                ' find the project item symbol it belongs to
                Dim netName As String = argSymb.Parent.NetName
                Dim qualifySymbolType As Boolean = True
                If argSymb.Parent.TestModifiers(SymbolModifiers.ByrefString) Then
                    Dim locProjItemSymb As VBSymbol = argSymb.GetProjectItemSymbol
                    ' the enum type may be converted into a private type within the current project item
                    If locProjItemSymb IsNot _projectItem.Symbol Then
                        netName = FormatCode("§0.§1", locProjItemSymb.NetName, netName)
                        qualifySymbolType = False
                    End If
                End If
                If Not argSymb.IsInProject(_project) Then
                    netName = FormatCode("§0.§1", argSymb.GetProjectSymbol.NetName, netName)
                    ' use the mapped type name if there is one
                    If TranslateHelpers.VB6MappedTypes.ContainsKey(netName) Then
                        netName = TranslateHelpers.VB6MappedTypes(netName)
                    End If
                End If
                ' When this is True, the ConvertSymbolType result replaces whatever netName was
                ' built above, including the project prefix and the VB6MappedTypes lookup.
                If qualifySymbolType Then
                    netName = _codeGenerator.ConvertSymbolType(argSymb.Parent, True, False, False)
                End If
                argText = netName & "." & argText
            End If

        ElseIf argSymb.Kind = SymbolKind.PrimitiveType Then
            If VB6SpecialMethods.ConditionalBreak(0) Then Debugger.Break()
            argText = argSymb.NetName

        ElseIf argSymb.IsKindOf(SymbolKind.Class, SymbolKind.Type, SymbolKind.Module, SymbolKind.Enum) Then
            If VB6SpecialMethods.ConditionalBreak(0) Then Debugger.Break()
            argText = ConvertTypeArgument(mainArg)

        ElseIf argSymb.IsKindOf(SymbolKind.PrjReference, SymbolKind.Project) Then
            If VB6SpecialMethods.ConditionalBreak(0) Then Debugger.Break()
            argText = argSymb.NetName

        ElseIf argSymb.Kind = SymbolKind.UnaryOperator Then
            Dim operandArg As VBArgument = mainArg.Operands(0)
            Select Case argSymb.Name
                Case "new"
                    argText = FormatCode("New §0()", ConvertTypeArgument(operandArg, True))
                    ' replace a new font object with a default GDI font
                    If operandArg.Symbol.IsGdiFont(True) Then
                        ' Any New on a GDI font becomes this fixed font; the operand's type text
                        ' built above is discarded.
                        argText = "New Font(""Arial"", 8)"
                    End If
                Case "addressof"
                    argText = FormatCode("AddressOf §0", ConvertArgument(operandArg, ArgumentKind.Method))
                    If Not baseSymb.Symbol.IsDeclare Then _codeGenerator.AppendWarning(VB6WarningID.AddressOfNotSupported)
                Case "+§", "-§"
                    ' in VB6 it can appear after "=", "(" or comparison operators
                    argText = FormatCode("§0§1", TranslateHelpers.ConvertKeyword(argSymb.Name), ConvertArgument(operandArg, ArgumentKind.Scalar))
                Case "byval"
                    argText = ConvertArgument(operandArg, ArgumentKind.Scalar)
                Case "("
                    argText = EmbedInParenthesis(ConvertArgument(operandArg, ArgumentKind.Expression))
                Case "not"
                    If operandArg.Symbol.Name = "is" AndAlso operandArg.Operands.Count = 2 AndAlso
                       Not DebugHelpers.DisableIsNot Then
                        argText = ConvertIsArguments("IsNot", operandArg.Operands(0), operandArg.Operands(1))
                    Else
                        argText = FormatCode("Not §0", ConvertArgument(operandArg))
                    End If
                Case Else
                    ' other unary operators are followed by a white space
                    argText = FormatCode("§0 §1", TranslateHelpers.ConvertKeyword(argSymb.Name), ConvertArgument(operandArg))
            End Select

        ElseIf argSymb.Name = "." Then
            Dim leftArg As VBArgument = mainArg.Operands(0), rightArg As VBArgument = mainArg.Operands(1)
            Dim leftSymb As VBSymbol = leftArg.Symbol

            ' An empty literal on the left side produces no text before the dot.
            If leftSymb.Name <> String.Empty OrElse leftSymb.Kind <> SymbolKind.Literal Then
                ' convert the expression before the dot
                argText = ConvertArgument(leftArg, ArgumentKind.Expression)
                If leftSymb.IsVB6Variant Then
                    ' if converting a variant method into a typed method, add the ".Value" keyword if required
                    AppendValueSuffix(argText)
                ElseIf argText = "MyBase" AndAlso
                       _projectItem.RendersAsUserControl AndAlso rightArg.Symbol IsNot Nothing Then
                    Dim rightSymb As VBSymbol = rightArg.Symbol
                    If rightSymb.Name = "." Then rightSymb = rightArg.Operands(0).Symbol
                    ' replace MyBase with a Me reference
                    If rightSymb.Parent Is Nothing OrElse rightSymb.Kind = SymbolKind.Component Then argText = "Me"
                End If
            End If

            ' if the leftmost element is a WithStatement symbol, replace it with the actual symbol being accessed by WithVar
            If leftSymb.Kind = SymbolKind.WithOperator Then leftSymb = leftArg.GetRightmostOperand.Symbol

            ' These properties are not converted on the right side. Instead the name of a helper
            ' is recorded, and it wraps the whole expression further down. Icon-typed pictures are
            ' excluded from GetPictureHandle6.
            If leftSymb.IsGdiFont AndAlso rightArg.Symbol.Kind = SymbolKind.Property AndAlso
                    EqualStrings(rightArg.Symbol.Name, "Weight") Then
                wrapperMethodName = "GetFontWeight6"
            ElseIf leftSymb.IsStdPicture AndAlso rightArg.Symbol.Kind = SymbolKind.Property AndAlso
                    EqualStrings(rightArg.Symbol.Name, "Type") Then
                wrapperMethodName = "GetPictureType6"
            ElseIf leftSymb.IsStdPicture AndAlso rightArg.Symbol.Kind = SymbolKind.Property AndAlso
                    EqualStrings(rightArg.Symbol.Name, "Handle") AndAlso
                    leftSymb.NetType IsNot Types.Icon Then
                wrapperMethodName = "GetPictureHandle6"
            Else
                ' wrapperMethodName is passed by reference so a nested "." on the right side can
                ' set it. leftArg is passed as baseArg so method arguments can look up byref
                ' definitions on the object.
                Dim rightText As String = ConvertArgument(rightArg, argKind, wrapperMethodName, leftArg)

                ' determine if the right side has been wrapped by "GetDefaultMember()"
                Dim useDefaultMemberWrapper As Boolean = (GetDefaultMemberArgument(rightText) IsNot Nothing)
                If useDefaultMemberWrapper Then
                    rightText = UnwrapGetDefaultMember(rightText)

                ElseIf rightText.ContainsChar("("c) AndAlso Not leftArg.Symbol.Kind = SymbolKind.WithOperator AndAlso
                       Not leftArg.Symbol.TestModifiers(SymbolModifiers.ReturnVariable) AndAlso
                       Not leftArg.Symbol.MustPreserveAssignmentKind Then
                    ' remove the name of the default property from the right side text
                    If leftArg.Symbol.ParametersCount <= 0 OrElse Not leftArg.Symbol.Parameters(0).IsOptionalParameter Then
                        Dim parenthPos As Integer = rightText.IndexOf("("c)
                        ' find the default property (if any) of symbol type being referenced
                        Dim defaultSymbol As VBSymbol = leftSymb.GetDefaultSymbol(_projectItem)
                        ' Strips the default property name so the index is applied to the object
                        ' directly. For example, "Item(3)" becomes "(3)" and, with no dot added
                        ' below, renders as "col(3)". This only happens when the default symbol
                        ' really is a default property with a matching name.
                        If defaultSymbol IsNot Nothing AndAlso EqualStrings(defaultSymbol.Name, rightText.Substring(0, parenthPos)) AndAlso
                           defaultSymbol.IsDefaultProperty Then
                            rightText = rightText.Substring(parenthPos)
                        End If
                    End If
                End If

                If rightText.StartsWithChar("["c) Then
                    ' it is a non-standard identifier, like [Model], so remove brackets
                    rightText = Regex.Replace(rightText, "^\[(?<arg>\w+)\]", "${arg}")
                End If

                If IsAnyOf(leftSymb.GetNetTypeName(Nothing), Types.VB6CollectionVariant.Name) AndAlso
                   rightArg.Symbol.Name = "." AndAlso rightArg.Operands(0).Symbol.IsDefaultProperty Then
                    ' in VB6 it's possible to use a Collection of variants as an array of objects 
                    ' with Item() and Keys() as default members, so if the argument has the 
                    ' pattern "...c1.element.Text", replace "c1.element" with "c1.Value.element"
                    Dim tokens As String() = ParseHelpers.GetTokens(rightText, True)
                    Dim pos As Integer = ParseHelpers.FindToken(tokens, 0, ".")
                    If pos >= 0 Then
                        ' Only the first "." token is replaced.
                        tokens(pos) = ".Value."
                    End If
                    rightText = String.Join(String.Empty, tokens)
                End If

                If Not rightText.StartsWithChar("("c) Then
                    ' add the dot unless the right side starts with an index
                    argText &= "."
                    ' The right side was converted to "CObj(...)", so the cast is moved out to
                    ' cover the left part too. For left "x" and right "CObj(y)", the result is
                    ' "CObj(x.y)". The value 5 is the length of "CObj(".
                    If rightText.StartsWith("CObj(", StringComparison.Ordinal) Then
                        ' some symbols are converted to CObj(), and the external dot is out of the cast
                        argText = "CObj(" & argText
                        rightText = rightText.Substring(5)
                    End If
                End If
                argText &= rightText
                ' wrap the whole expression with GetDefaultMember6() again
                If useDefaultMemberWrapper Then argText = TranslateHelpers.WrapGetDefaultMember(argText)

                ' an aliased symbol replaces the whole expression
                If Not String.IsNullOrEmpty(rightArg.Symbol.GetAliasName) Then
                    ' An alias replaces the whole expression, left part included.
                    argText = rightText
                End If
            End If

            ' replace Debug.Write/Debug.WriteLine with the DebugPrint6 helpers
            If argText.StartsWith("Debug.Write(", StringComparison.Ordinal) OrElse
                argText.StartsWith("Debug.WriteLine(", StringComparison.Ordinal) AndAlso
                    rightArg.Operands.Count <> 1 Then
                ' AndAlso binds tighter than OrElse, so the operand-count test applies only to the
                ' Debug.WriteLine form; Debug.Write( is always rewritten. The result is
                ' "DebugPrint6" or "DebugPrintLine6".
                argText = Regex.Replace(argText, "^Debug.Write(?<line>Line)?", "DebugPrint${line}6")
            End If

            argText = ConvertDataRecordsetMember(argText, leftSymb)

            ' add the missing wrapper method name if required (eg, GetFontWeight6)
            If Not String.IsNullOrEmpty(wrapperMethodName) AndAlso
               (baseSymb Is Nothing OrElse baseSymb.Symbol.Name <> ".") Then
                ' if the symbol name has no prefix then use the currentWithText
                If argText.Length = 0 Then argText = _projectItem.WithTextStack.Peek()
                argText = FormatCode("§0(§1)", wrapperMethodName, argText)
                wrapperMethodName = String.Empty
            End If

        ElseIf argSymb.Kind = SymbolKind.BinaryOperator Then
            ' deal with operators '=', '+', '-', '*', '/', '^', 'And', '&', '<', '>=', '<>', etc
            Dim leftArg As VBArgument = mainArg.Operands(0)
            Dim rightArg As VBArgument = mainArg.Operands(1)
            Dim name As String = argSymb.Name
            Dim leftText As String = String.Empty, rightText As String = String.Empty

            ' translate the operator name if required
            Select Case name
                Case "is"
                    argText = ConvertIsArguments("Is", leftArg, rightArg)
                Case "mod"
                    leftText = ConvertArgument(leftArg)
                    rightText = ConvertArgument(rightArg)
                    ' in VB6 Mod works also with non-integer values
                    If Not IsAnyOf(leftArg.GetTypeSymbol(_projectItem).Name, "Integer", "Long") AndAlso
                       Not leftArg.Symbol.IsVB6Variant Then leftText = WrapArgumentText("CInt", leftText)
                    If Not IsAnyOf(rightArg.GetTypeSymbol(_projectItem).Name, "Integer", "Long") AndAlso
                       Not rightArg.Symbol.IsVB6Variant Then rightText = WrapArgumentText("CInt", rightText)
                    WrapEnumIfWithVariant(leftText, rightText, leftArg, rightArg)
                    argText = FormatCode("§0 Mod §1", leftText, rightText)
                Case "eqv"
                    ' <expr> Eqv <expr>   --> <expr> = <expr>
                    argText = FormatCode("(CBool(§0) = CBool(§1))", ConvertArgument(leftArg), ConvertArgument(rightArg))
                Case "imp"
                    ' <expr> Imp <expr>   --> (Not (<expr>) Or <expr>)
                    argText = FormatCode("(Not (§0) Or §1)", ConvertArgument(leftArg), ConvertArgument(rightArg))
                Case "or", "and"
                    If currentSymb.GetBooleanPragma("logicalops", False) Then name = If(name = "and", "andalso", "orelse")
                    leftText = ConvertArgument(leftArg)
                    rightText = ConvertArgument(rightArg)
                    WrapEnumIfWithVariant(leftText, rightText, leftArg, rightArg)
                    argText = FormatCode("§0 §1 §2", leftText, TranslateHelpers.ConvertKeyword(name), rightText)
                Case "typeof"
                    Dim typeOfOperandText As String = ConvertArgument(leftArg, ArgumentKind.Expression)
                    rightArg.Symbol.EvalTypeSymbol(_projectItem) ' in case symbol side wasn't yet converted
                    Dim outPattern As String = "TypeOf §0 Is §1"
                    If leftArg.GetRightmostOperand.Symbol.IsVB6Variant Then
                        ' in case left arg is a late-bound variant symbol then use IsTypeOf6() method
                        outPattern = "IsTypeOf6(§0, GetType(§1))"
                    ElseIf rightArg.Symbol.Kind = SymbolKind.Type Then
                        ' in case of user-defined types compare the type of the instance
                        outPattern = "(§0.GetType() Is GetType(§1))"
                    ElseIf IsAnyOf(rightArg.Symbol.NetName, "Object") Then
                        ' The left expression appears twice in this pattern, so it is evaluated
                        ' twice in the generated code.
                        outPattern = "(Not TypeOf §0 Is String AndAlso Not §0.GetType().IsValueType)"
                    End If
                    argText = FormatCode(outPattern, typeOfOperandText, ConvertTypeArgument(rightArg))

                Case Else
                    ' convert both operands, adjusting them to each other's type
                    leftText = ConvertAssignmentValue(ConvertArgument(leftArg), leftArg.Kind, leftArg, argSymb, rightArg)
                    rightText = ConvertAssignmentValue(ConvertArgument(rightArg), rightArg.Kind, rightArg, argSymb, leftArg)
                    WrapEnumIfWithVariant(leftText, rightText, leftArg, rightArg)
                    argText = FormatCode("§0 §1 §2", leftText, TranslateHelpers.ConvertKeyword(name), rightText)
            End Select

            ' Is, TypeOf, Eqv and Imp leave leftText and rightText empty, so only the first branch
            ' can wrap them in CVar6. The second branch does not wrap again when either side is
            ' already a CVar6 call.
            If ParseHelpers.IsBooleanOperator(name) AndAlso currentSymb.GetChangeVariantToVB6VariantPragma() IsNot Nothing AndAlso
               (leftArg.IsLateBoundVariantMember(currentSymb, False) OrElse
                rightArg.IsLateBoundVariantMember(currentSymb, False)) Then
                ' in case of late-bound variant members for boolean operators, 
                ' wrap the full operator expression with the CVar6() method
                argText = WrapArgumentText("CVar6", argText)
            ElseIf leftText.Length > 0 AndAlso rightText.Length > 0 AndAlso
                   Not leftText.StartsWith("CVar6(", StringComparison.Ordinal) AndAlso
                   Not rightText.StartsWith("CVar6(", StringComparison.Ordinal) AndAlso
                   currentSymb.GetChangeVariantToVB6VariantPragma() IsNot Nothing Then
                If leftArg.IsLateBoundVariantMember(currentSymb, False) OrElse
                   rightArg.IsLateBoundVariantMember(currentSymb, False) Then
                    argText = WrapArgumentText("CVar6", argText)
                End If
            End If
        Else
            If argSymb.IsKindOf(SymbolKind.ClassVar, SymbolKind.Component, SymbolKind.LocalVar, SymbolKind.Parameter,
                                SymbolKind.TypeItem, SymbolKind.Event, SymbolKind.Function, SymbolKind.Sub, SymbolKind.Property) Then
                argText = argSymb.GetNetName(currentSymb)
                ' determine the type of this item NOW so that it can be used to initialise a variable
                argSymb.EvalTypeSymbol(_projectItem)

                ' determine if it's a private member of a form
                Dim currProjItemSymbol As VBSymbol = currentSymb.GetProjectItemSymbol
                If currProjItemSymbol IsNot Nothing AndAlso currProjItemSymbol.Kind = SymbolKind.Form AndAlso
                   argSymb.Name = currProjItemSymbol.Name AndAlso
                   argSymb.Kind = SymbolKind.ClassVar AndAlso baseArg Is Nothing Then
                    ' manage a member with the same name of the Form, like "Dialog1.Dialog1_Method()"
                    _codeGenerator.AppendWarning(VB6WarningID.SameFormAndMemberName, currProjItemSymbol.Name)
                    argText = "Me"
                ElseIf currProjItemSymbol IsNot Nothing AndAlso
                       currProjItemSymbol.Kind = SymbolKind.DataEnvironment AndAlso
                       argSymb.Name = currProjItemSymbol.Name & DataEnvironmentSuffix AndAlso
                       argSymb.Kind = SymbolKind.ClassVar AndAlso baseArg Is Nothing Then
                    ' manage a member with the same name of the DataEnvironment, like "Dataenvironment1.Dataenvironment1"
                    _codeGenerator.AppendWarning(VB6WarningID.SameDataEnvironmentAndMemberName, currProjItemSymbol.Name)
                    argText = "Me"
                Else
                    Dim isBaseReference As Boolean = False
                    If currProjItemSymbol IsNot Nothing AndAlso argSymb.Kind = SymbolKind.ClassVar Then
                        If currProjItemSymbol.Kind = SymbolKind.UserControl OrElse
                           currProjItemSymbol.Kind = SymbolKind.UserDocument OrElse
                           currProjItemSymbol.Kind = SymbolKind.PropertyPage Then
                            ' A class variable named like the item kind, for example
                            ' "UserControl", refers to the base class. This applies only when it
                            ' is not a member of another object.
                            If EqualStrings(argSymb.Name, currProjItemSymbol.Kind.ToString) AndAlso baseArg Is Nothing Then
                                argText = "MyBase"
                                isBaseReference = True
                            End If
                        End If
                    End If

                    If Not isBaseReference Then
                        If _project.SymbolWithWarnings.ContainsKey(argSymb) Then
                            ' don't insert the warning if the function must return a value
                            If argSymb.Name <> "LoadPicture" OrElse mainArg.Operands.Count > 1 Then
                                _codeGenerator.AppendWarning(_project.SymbolWithWarnings(argSymb))
                            End If
                        ElseIf argSymb.IsKindOf(SymbolKind.ClassVar, SymbolKind.Component) Then
                            ' manage the case of a client referencing an undeclared member of another project
                            argText = ProjectItemPrefixToSolveTypeAmbiguity(argSymb) & argText
                        End If
                    End If
                End If

                ' Non-array auto-instancing members are wrapped before arguments are appended.
                ' Arrays are wrapped further down, after their index arguments are appended, and
                ' only when indexed.
                If argSymb.TestModifiers(SymbolModifiers.UseAutoNew) AndAlso argSymb.IsAutoInstancing AndAlso
                   Not argSymb.IsArray Then
                    ' use AutoNew6() method in autoinstancing case
                    argText = WrapArgumentText("AutoNew6", argText)
                End If

                ' perform standard translations for methods, optionally inserting arguments
                If argSymb.IsMethodOrProperty AndAlso argSymb.Parent IsNot Nothing Then

                    If argText.StartsWith("Math.", StringComparison.Ordinal) AndAlso
                       _project.GetProjectItemByName("Math") IsNot Nothing Then
                        ' in case of a project with a "Math" class in it, force the full path
                        argText = "Global.System." & argText
                    ElseIf baseSymb Is Nothing OrElse baseSymb.Symbol.Name <> "." Then
                        If argSymb.Parent.Kind = SymbolKind.Module Then
                            ' top-level methods of VB6 standard modules can be referenced directly
                            ' (but not in case another symbol with the same name is found)
                            Dim resolved As VBSymbol = _projectItem.FindSymbol(argText, Nothing, False, Nothing, "")
                            If resolved IsNot Nothing AndAlso resolved IsNot argSymb Then
                                argText = argSymb.Parent.NetName & "." & argText
                                ' append the library namespace in case it is referenced from a client project
                                If Not argSymb.IsInProject(_project) Then
                                    argText = argSymb.Parent.Parent.NetName & "." & argText
                                End If
                            End If
                        ElseIf argSymb.Parent.Kind = SymbolKind.Class AndAlso argSymb.Parent.IsGlobalClass Then
                            Dim projItem As VBProjectItem = argSymb.Parent.GetProjectItem
                            If projItem IsNot Nothing AndAlso projItem.RenderMode = ClassRenderMode.Module Then
                                argText = projItem.Project.NetName & "." & argText
                            End If
                        ElseIf _projectItem.Kind = ProjectItemKind.UserControl AndAlso
                               argSymb.Kind = SymbolKind.Property AndAlso IsAnyOf(argSymb.Name, "Width", "Height") Then
                            ' Width and Height refer to the base user control
                            argText = "MyBase." & argText
                        End If
                    End If
                End If

                ' use the variant-aware version of these VBA functions
                If argSymb.Kind = SymbolKind.Function AndAlso argSymb.TestModifiers(SymbolModifiers.External) AndAlso
                   IsAnyOf(argSymb.Name, "Int", "Fix", "Val", "CallByName", "FormatNumber", "FormatPercent", "FormatCurrency", "DatePart", "DateAdd", "DateDiff") AndAlso
                   argSymb.Parent IsNot Nothing AndAlso argSymb.Parent.FullName.StartsWith("VBA.", StringComparison.Ordinal) AndAlso
                   mainArg.IsVB6Variant Then
                    ' The suffix is appended before the arguments, so "Int(v)" becomes "Int6(v)".
                    argText &= "6"
                End If

                If argText.StartsWith("VBA.", StringComparison.Ordinal) Then
                    ' a reference like "VBA.Date" is possible in VB6 but not in VB.NET
                    Dim token As String() = argText.Split("."c)
                    Dim localName As String = token(token.Length - 1)
                    Dim localSymbol As VBSymbol = _projectItem.FindSymbol(localName, Nothing, False, Nothing, "")
                    If localSymbol Is Nothing OrElse localSymbol.IsExternal Then
                        ' if there isn't a local symbol with this name, skip namespace
                        argText = localName
                    Else
                        ' otherwise reflect that it is actually a reference to VB namespace  (eg, Command$)
                        argText = "VB." & localName
                    End If
                End If

                Dim aliasName As String = argSymb.GetAliasName()
                If Not String.IsNullOrEmpty(aliasName) Then
                    ' in case of an aliased symbol, simply replace its presence with the alias name 
                    ' (eg, String.Len() --> String.Length, InStr() --> String.IndexOf())
                    argText = aliasName
                End If

                ' Method-kind references are rendered without their arguments.
                If argKind <> ArgumentKind.Method Then
                    If argSymb.IsMethod OrElse mainArg.Operands.Count > 0 Then
                        argText &= ConvertMethodArguments(mainArg, argSymb, baseArg)
                    End If
                End If

                If argSymb.IsFunction AndAlso
                   argSymb.Parent IsNot Nothing AndAlso argSymb.Parent.FullName = "VB.Global" AndAlso
                   argSymb.Name.StartsWith("LoadRes", StringComparison.Ordinal) Then
                    ' === Convert resource references
                    argText = ConvertResourceReference(argText, argSymb, mainArg)
                End If

                If argSymb.TestModifiers(SymbolModifiers.UseAutoNew) AndAlso
                   argSymb.IsAutoInstancing AndAlso argSymb.IsArray AndAlso mainArg.Operands.Count > 0 AndAlso
                   Not argSymb.TestModifiers(SymbolModifiers.UseVB6Array) Then
                    ' use AutoNew6() method in autoinstancing case only with array with indexes
                    argText = WrapArgumentText("AutoNew6", argText)
                End If
            Else
                argText = argSymb.NetName
                If VB6SpecialMethods.ConditionalBreak(0) Then Debugger.Break()
            End If
        End If

        Dim lastOperand As VBArgument = mainArg.GetRightmostOperand
        Dim argTypeSymb As VBSymbol = lastOperand.Symbol
        ' in case of a function this type must coincide with the one returned by the function
        Dim argSymbType As VBSymbol = argTypeSymb.EvalTypeSymbol(_projectItem)

        If argKind = ArgumentKind.Scalar AndAlso argSymbType IsNot Nothing AndAlso argTypeSymb.Parent IsNot Nothing Then
            If mainArg.Symbol.IsFixedString AndAlso (Not mainArg.Symbol.IsArray OrElse mainArg.Operands.Count > 0) Then
                ' this code retrieves a scalar value from a fixed-size string
                AppendValueSuffix(argText)
            ElseIf Not IsSpecialConstant(argText) AndAlso Not argTypeSymb.IsScalar AndAlso
               Not argTypeSymb.IsArray AndAlso argTypeSymb.Kind <> SymbolKind.Const AndAlso
               Not argTypeSymb.IsExternal AndAlso
               argTypeSymb.SupportsLateBinding AndAlso (Not argTypeSymb.IsFunctionOrProperty OrElse
                argTypeSymb.ParametersCount = 0) Then
                ' prepare for symbols whose type cannot be determined at compile time 
                ' leave if the default member argument is already present
                If IsAnyOf(argTypeSymb.EvalInferredTypeName(_projectItem, Nothing), "Variant", "Object") AndAlso
                   GetDefaultMemberArgument(argText) Is Nothing Then
                    ' check if there is a return type that requires a call to the GetDefaultMember6() 
                    ' method to recover the default member at run time
                    If argTypeSymb.RequiresDefaultMemberSupport(False) Then
                        ' if argText is left "f.ListItems.Item(3)", gives back "f.ListItems.Item, 3"
                        Dim parenthPos As Integer = argText.IndexOf("("c)
                        If parenthPos > 0 AndAlso argText.EndsWithChar(")"c) AndAlso
                           Not argText.EndsWith("()", StringComparison.Ordinal) Then
                            ' Splits the trailing index off so GetDefaultMember6 receives the
                            ' member and its arguments separately. For "f.ListItems.Item(3)",
                            ' parenthPos is 16 and the length is 19, so this yields
                            ' "f.ListItems.Item, 3". Only the first "(" is used, so "a(b(1))"
                            ' becomes "a, b(1)". Text ending in "()" or starting with "(" is left
                            ' as it is.
                            argText = FormatCode("§0, §1", argText.Substring(0, parenthPos),
                                argText.Substring(parenthPos + 1, argText.Length - 2 - parenthPos))
                        End If
                        argText = WrapGetDefaultMember(argText)
                    Else
                        ' determine if it can contain an object reference in the future
                        CheckMissingGetDefaultMember(argTypeSymb, argText)
                    End If
                End If
            End If
        End If

        _argumentStack.Pop()
        Return argText
    End Function

    Public Function ConvertAssignmentValue(ByVal argText As String, ByVal argKind As ArgumentKind,
                                           ByVal fromArg As VBArgument, ByVal toSymb As VBSymbol,
                                           Optional toArg As VBArgument = Nothing) As String
        Dim currentSymb As VBSymbol = _projectItem.PeekSymbol
        Dim fromSymb As VBSymbol = fromArg.GetRightmostOperand.Symbol

        ' Skip conversion if we couldn't determine the type
        If fromSymb.EvalTypeSymbol(_projectItem) Is Nothing OrElse
           toSymb.EvalTypeSymbol(_projectItem) Is Nothing Then Return argText

        ' New expressions are returned early. They are wrapped in CVar6 only when they go into a
        ' variant and the created type has no variant conversion.
        If argText.StartsWith("New ", StringComparison.Ordinal) Then
            If toSymb.IsVB6Variant AndAlso
               fromArg.Operands.Count = 1 AndAlso Not fromArg.Operands(0).Symbol.SupportsVariantConversion Then
                argText = WrapArgumentText("CVar6", argText)
            End If
            Return argText
        End If

        Dim fromType As String = fromSymb.TypeSymbol.NetName
        Dim toType As String = toSymb.TypeSymbol.NetName

        ' Any variant source, including text already wrapped in CVar6, is compared as the VB6
        ' variant helper type.
        If fromSymb.IsVB6Variant OrElse fromArg.GetRightmostOperand.IsVB6Variant OrElse
           argText.StartsWith("CVar6(", StringComparison.Ordinal) Then fromType = Types.VB6Variant.Name
        If toSymb.IsVB6Variant Then toType = Types.VB6Variant.Name
        If IsColorType(fromSymb.NetType) OrElse IsColorType(fromType) Then fromType = "OLE_COLOR"
        If IsColorType(toSymb.NetType) OrElse IsColorType(toType) Then toType = "OLE_COLOR"

        If fromType = "Image" AndAlso toType = "Image" AndAlso
           IsPictureTypeName(fromSymb.TypeSymbol.FullName) <> IsPictureTypeName(toSymb.TypeSymbol.FullName) Then
            ' correct if one of the two symbols is an object with StdPicture interface
            If IsPictureTypeName(fromSymb.TypeSymbol.FullName) Then fromType = "StdPicture" Else toType = "StdPicture"
        ElseIf IsAnyOf(fromType, "StdDataFormat", "StdFormat.StdDataFormat") AndAlso
               toSymb.Name = "DataFormat" AndAlso toArg IsNot Nothing AndAlso
               toArg.Symbol.Name = "." AndAlso toArg.Operands(0).Symbol.NetType IsNot Nothing AndAlso
               VB6SpecialMethods.ConditionalBreak(1) Then
            Debugger.Break()
        End If

        If toSymb.NetType Is Types.Icon Then toType = "Icon"
        If fromSymb.NetType Is Types.Icon OrElse argText.StartsWith("My.Resources.ico", StringComparison.Ordinal) Then fromType = "Icon"
        If argText.StartsWith("My.Resources.cur", StringComparison.Ordinal) Then fromType = "Cursor"
        ' "()" is appended only to an array referenced without an index, so an indexed element
        ' compares as its element type.
        If fromSymb.IsArray AndAlso fromArg.GetRightmostOperand.Operands.Count = 0 Then fromType &= "()"
        If toSymb.IsArray AndAlso (toArg Is Nothing OrElse toArg.GetRightmostOperand.Operands.Count = 0) Then toType &= "()"

        If toType = "Byte()" AndAlso fromSymb.Name = "StrConv" AndAlso
           argText.StartsWith("StrConv6", StringComparison.Ordinal) Then fromType = "String"

        ' Equal normalized types need no conversion. This check comes after the variant, color,
        ' icon, array and StrConv adjustments above, which may have changed one side.
        If fromType = toType Then Return argText

        If argKind = ArgumentKind.Object AndAlso IsAnyOf(toType, "Object") Then Return argText

        If fromType = "Byte()" AndAlso IsAnyOf(toType, "String", "String*") Then
            argText = WrapArgumentText("ByteArrayToString6", argText, toSymb)
        ElseIf IsAnyOf(fromType, "String", "String*") AndAlso toType = "Byte()" Then
            argText = WrapArgumentText("StringToByteArray6", argText, toSymb)

        ElseIf fromType = "Date" AndAlso ParseHelpers.IsNumericTypeName(toType) Then
            ' conversions between doubles and dates
            argText = GenerateDateToDouble(argText)
        ElseIf toType = "Date" AndAlso ParseHelpers.IsNumericTypeName(fromType) Then
            argText = GenerateDoubleToDate(argText)
        ElseIf ParseHelpers.IsNumericTypeName(fromType) AndAlso
               IsAnyOf(toSymb.Name, "=", "<>", "<", "<=", ">", ">=") AndAlso toArg IsNot Nothing AndAlso
               toArg.GetRightmostOperand.Symbol.TypeName = "Date" Then
            argText = GenerateDoubleToDate(argText)

        ElseIf fromType = "Boolean" Then
            If toType = "Byte" Then argText = WrapArgumentText("CByte", argText, toSymb)

        ElseIf toSymb.IsVB6Variant AndAlso Not fromSymb.IsScalar AndAlso
               Not fromSymb.IsVB6Variant AndAlso Not fromSymb.TypeSymbol.SupportsVariantConversion Then
            ' don't assign structs, scalar arrays or immutable object types to variants
            If toArg Is Nothing OrElse Not toArg.IsArray Then
                argText = WrapArgumentText("CVar6", argText, toSymb)
                If fromSymb.TypeSymbol.Kind = SymbolKind.Type Then _codeGenerator.AppendWarning(VB6WarningID.UserDefinedTypeAssignmentToVariant)
            Else
                ' in case of arrays, use the CVarArray6() method
                argText = WrapArgumentText("CVarArray6", argText, toSymb)
            End If
        ElseIf toSymb.IsVB6Variant AndAlso toSymb.IsArray AndAlso
               argText.StartsWith("Array6(", StringComparison.Ordinal) AndAlso fromSymb.Name = "Array" Then
            ' variant arrays created with the Array() method require being converted into CVarArray6()
            argText = WrapArgumentText("CVarArray6", argText)
        ElseIf toSymb.IsVB6Variant AndAlso argText = "Nothing" Then
            argText = Types.VB6Variant.Name & ".Nothing"

        ElseIf (fromSymb.IsVB6Variant OrElse fromType = Types.VB6Variant.Name) AndAlso
               toType = "Boolean" AndAlso currentSymb.GetBooleanPragma("nullsupport", False) AndAlso
               Not ParseHelpers.IsBooleanOperator(toSymb.Name) Then
            argText = WrapArgumentText("CBool6", argText, toSymb)

        ElseIf toSymb.IsEnumValue AndAlso
               (fromSymb.IsVB6Variant OrElse
                Regex.IsMatch(argText, "^(IIf|Choose)6?\(", RegexOptions.IgnoreCase)) Then
            ' convert argument to match the enum type
            argText = WrapArgumentText("CInt", argText, toSymb)

        ElseIf fromSymb.IsVB6Variant AndAlso Not toSymb.IsVB6Variant AndAlso
               toSymb.Kind = SymbolKind.Parameter AndAlso toSymb.IsArray Then
            ' convert a late-bound type into a typed value by appending a ".Value" keyword if required
            AppendValueSuffix(argText)

        ElseIf fromSymb.IsVB6Variant AndAlso Not toSymb.IsVB6Variant AndAlso
               Not fromArg.IsArray AndAlso (toArg Is Nothing OrElse
               Not toArg.IsArray) AndAlso Not toSymb.TypeSymbol.SupportsVariantConversion Then
            ' if a late-bound symbol is converted into a value with a non-primitive type, append the ".Value" qualifier
            ' (but not for Object parameters of the variant helper methods)
            If Not (toSymb.Kind = SymbolKind.Parameter AndAlso IsAnyOf(toSymb.TypeName, "Object") AndAlso
                    toSymb.Parent IsNot Nothing AndAlso toSymb.Parent.NetName.EndsWithChar("6"c) AndAlso
                    Types.VB6VariantMethods.GetMethod(toSymb.Parent.NetName) IsNot Nothing) Then
                AppendValueSuffix(argText)
            End If

        ElseIf fromArg.IsLateBoundVariantMember(currentSymb, False) AndAlso
               Not toSymb.IsVB6Variant AndAlso toArg IsNot Nothing AndAlso
               toArg.IsArray AndAlso toSymb.TypeSymbol.SupportsVariantConversion Then
            ' if a late-bound symbol is assigned to an array element, 
            ' use the "CVar6()" wrapper method
            argText = WrapArgumentText("CVar6", argText, toSymb)

        ElseIf fromArg.IsLateBoundVariantMember(currentSymb, False) AndAlso
               Not toSymb.IsVB6Variant AndAlso Not toSymb.IsScalar AndAlso
               toSymb.TypeSymbol.SupportsVariantConversion Then
            ' use the "CVar6()" wrapper method before assigning it to a typed variable except if argument returns a scalar
            argText = WrapArgumentText("CVar6", argText, toSymb)

        ElseIf fromArg.IsLateBoundVariantMember(currentSymb, False) AndAlso toSymb.IsScalar Then
            ' in case of a scalar typed value convert it to the right type
            If toSymb.IsEnumValue OrElse IsAnyOf(toSymb.TypeName, "Integer", "Long") Then
                argText = WrapArgumentText("CInt", argText, toSymb)
            Else
                argText = WrapArgumentText("CVar6", argText, toSymb)
            End If
        ElseIf toSymb.IsEnumValue AndAlso fromArg.IsVB6Variant AndAlso
               Not argText.StartsWith("CInt(", StringComparison.Ordinal) Then
            ' argText is a variant expression that must be converted into a scalar
            argText = WrapArgumentText("CInt", argText)

        Else
            If IsAnyOf(fromType, "Icon", "Cursor") AndAlso IsPictureTypeName(toType) Then
                argText &= ".ToBitmap()"
            ElseIf IsPictureTypeName(fromType) AndAlso toType = "Icon" Then
                argText = WrapArgumentText("BitmapToIcon6", argText)
            ElseIf toType = "Icon" AndAlso StartsEndsWith(argText, "LoadPicture6(", ")") Then
                ' convert "LoadPicture6(filename)" to "New Icon(filename)" but not if there are multiple args
                Dim tokens As String() = ParseHelpers.GetTokens(argText, True)
                ' The text is rewritten only when it contains no comma, so a call with several
                ' arguments keeps LoadPicture6.
                If ParseHelpers.FindToken(tokens, 0, ",") < 0 Then
                    tokens(0) = "New System.Drawing.Icon"
                    argText = String.Join(String.Empty, tokens)
                End If
            ElseIf fromType = "Icon" AndAlso IsAnyOf(toType, "Integer", "Long", "Double") Then
                argText &= ".Handle"

            ElseIf toType.Contains("FormWindowState") AndAlso
                   IsAnyOf(argText, "VBA.VbFileAttribute.vbNormal", "FileAttribute.Normal") Then
                ' Me.WindowState = vbNormal   -->   Me.WindowState = FormWindowStateConstants.vbNormal
                argText = "VBRUN.FormWindowStateConstants.vbNormal"

            ElseIf toType = "OLE_COLOR" AndAlso fromType <> "OLE_COLOR" Then
                ' in case a non-ole color is assigned to an ole color variable create a FromOleColor6() expression
                argText = WrapArgumentText("FromOleColor6", argText, toSymb)
            ElseIf toType <> "OLE_COLOR" AndAlso fromType = "OLE_COLOR" Then
                ' in the contrary case, create a ToOleColor6() expression
                argText = WrapArgumentText("ToOleColor6", argText, toSymb)

            ElseIf argKind = ArgumentKind.Scalar AndAlso
                   fromType = "Object" AndAlso GetDefaultMemberArgument(argText) Is Nothing Then
                ' check if there is a return type that requires a call to the GetDefaultMember6()
                ' method to recover the default member at run time
                If currentSymb.RequiresDefaultMemberSupport(False) Then
                    argText = WrapGetDefaultMember(argText)
                ElseIf fromSymb Is Nothing OrElse
                       Not fromSymb.CannotContainObjectReferences Then
                    ' determine if it can contain an object reference in the future
                    CheckMissingGetDefaultMember(currentSymb, argText)
                End If

            ElseIf IsPictureTypeName(toType) Then
                ' consider the special case of a StdPicture type
                Dim defSymb As VBSymbol = fromSymb.TypeSymbol.GetDefaultSymbol()
                If defSymb IsNot Nothing AndAlso defSymb.EvalTypeSymbol(_projectItem) IsNot Nothing AndAlso
                   defSymb.TypeSymbol.NetName = toSymb.TypeSymbol.NetName Then
                    argText = argText & "." & defSymb.NetName
                End If
            Else
                Dim defSymb As VBSymbol = fromSymb.TypeSymbol.GetDefaultSymbol()
                If defSymb IsNot Nothing AndAlso defSymb.EvalTypeSymbol(_projectItem) IsNot Nothing AndAlso
                   ((ParseHelpers.IsScalarVB6Type(defSymb.TypeSymbol.Name) AndAlso ParseHelpers.IsScalarVB6Type(toType)) OrElse toSymb.IsVariantScalar) Then
                    argText = argText & "." & defSymb.NetName
                End If
            End If
        End If

        Return argText
    End Function

    Private Function ConvertDataRecordsetMember(ByVal text As String, ByVal argSymb As VBSymbol) As String
        ' convert "xxx.Recordset.Yyy" into "xxx.Recordset_Yyy"
        Dim argTypeSymb As VBSymbol = argSymb.EvalAssumedTypeSymbol(_projectItem)
        If argTypeSymb IsNot Nothing AndAlso argTypeSymb.IsDataControl Then
            ' The "ctrl" group matches only the segment directly before ".Recordset". For example,
            ' "Me.Data1.Recordset.MoveNext" becomes "Me.Data1.Recordset_MoveNext".
            text = Regex.Replace(text, "(?<ctrl>[^\.]*)\.(?<rec>Recordset|Resultset)\." _
                & "(?<method>Move|MoveFirst|MovePrevious|MoveNext|MoveLast|AddNew|Update|CancelUpdate|" _
                & "FindFirst|FindPrevious|FindNext|FindLast|NextRecordset|Requery|Seek|BatchUpdate|" _
                & "CancelBatch|MoreResults|Resync|Bookmark|AbsolutePosition|PercentPosition|" _
                & "Filter|Sort)\b", "${ctrl}.${rec}_${method}", RegexOptions.IgnoreCase)
        End If
        Return text
    End Function

    Private Function ConvertIsArguments(ByVal opName As String, ByVal arg1 As VBArgument, ByVal arg2 As VBArgument) As String
        ' The type of the left operand is evaluated before conversion.
        arg1.Symbol.EvalTypeSymbol(_projectItem)
        Dim text1 As String = ConvertArgument(arg1, ArgumentKind.Expression)
        Dim text2 As String = ConvertArgument(arg2, ArgumentKind.Expression)
        ' in case of a variant (late-bound) operand add the Value keyword 
        If arg1.GetRightmostOperand.Symbol.IsVB6Variant AndAlso
           Not arg1.GetRightmostOperand.IsArray Then AppendValueSuffix(text1)
        If arg2.GetRightmostOperand.Symbol.IsVB6Variant AndAlso
           Not arg2.GetRightmostOperand.IsArray Then AppendValueSuffix(text2)
        ' remove the GetPictureHandle6() wrapper from the right operand before comparing them
        text2 = Regex.Replace(text2, "^GetPictureHandle6\((?<arg>.+)\)$", "${arg}")

        Return FormatCode("§0 §1 §2", text1, opName, text2)
    End Function

    Private Function ConvertLiteralText(ByVal text As String) As String
        ' constants in Char, Integer, Long format: eg 123% -> 123S
        If text Is Nothing Then
            text = "Nothing"
        ElseIf text.EndsWithChar("%"c) Then
            ' VB6 "%" is the 16-bit Integer suffix and maps to VB.NET "S" (Short), for example
            ' 123% becomes 123S. VB6 "&" is the 32-bit Long suffix and maps to VB.NET "%"
            ' (Integer).
            text = DeleteFromEnd(text, 1) & "S"
        ElseIf text.EndsWithChar("&"c) Then
            text = DeleteFromEnd(text, 1) & "%"
        ElseIf Regex.IsMatch(text, "^&H[89ABCDEF][0-9A-F]{3}$", RegexOptions.IgnoreCase) Then
            ' convert &HC000 to Short
            text &= "S"
        End If
        Return text
    End Function

    Private Function ConvertMethodArguments(ByVal mainArg As VBArgument, ByVal methodSymb As VBSymbol,
                                            Optional ByVal methodArg As VBArgument = Nothing) As String
        ' determine the type of each parameter now so that it can be used to initialise a variable
        For Each param As VBSymbol In methodSymb.Parameters
            param.EvalTypeSymbol(_projectItem)
        Next

        Dim argString As String = String.Empty
        Dim paramsCount As Integer = methodSymb.ParametersCount
        ' arguments that must not keep the GetDefaultMember6() wrapper
        Dim suppressedArgs() As String = {}
        Dim transAttr As VB6TranslateAttribute = TryCast(methodSymb.Value, VB6TranslateAttribute)
        ' The attribute lists zero-based argument positions separated by commas, for example
        ' "0,2". They are compared against CStr(iter), so entries with spaces around them would
        ' not match.
        If transAttr IsNot Nothing Then suppressedArgs = transAttr.SuppressDefaultMemberConversion.Split(","c)

        For iter As Integer = 0 To mainArg.Operands.Count - 1
            Dim arg As VBArgument = mainArg.Operands(iter), paramSymb As VBSymbol = Nothing
            Dim argName As String = String.Empty, forceByVal As Boolean = False
            If arg.Symbol Is VBSymbols.NamedArgument Then
                ' handle named arguments
                paramSymb = arg.Operands(0).Symbol
                argName = paramSymb.NetName
                arg = arg.Operands(1)
            ElseIf paramsCount > 0 Then
                ' AndAlso binds tighter than OrElse. An argument takes this branch when it lies
                ' past the declared parameters, or when it is in the last slot and that parameter
                ' is a ParamArray. Such arguments get no paramSymb, so ConvertAssignmentValue is
                ' skipped for them.
                If iter >= paramsCount OrElse
                   iter = paramsCount - 1 AndAlso methodSymb.Parameters(iter).TestModifiers(SymbolModifiers.ParamArray) Then
                    ' extra or ParamArray arguments of late-bound methods
                    If methodSymb.ParametersCount = 0 OrElse methodSymb.IsLateBoundMethod Then forceByVal = True
                Else
                    paramSymb = methodSymb.Parameters(iter)
                End If
            End If

            Dim argExpr As String = ConvertArgument(arg, arg.Kind)
            If GetDefaultMemberArgument(argExpr) IsNot Nothing AndAlso
               (Array.IndexOf(suppressedArgs, CStr(iter)) >= 0 OrElse (paramSymb IsNot Nothing AndAlso Not paramSymb.IsScalar)) Then
                argExpr = UnwrapGetDefaultMember(argExpr)
            End If

            ' translate into zero-based index by subtracting the first index value found setting the 'shiftindexes' pragma
            If mainArg.Symbol.IsArray Then
                Dim pragma As VBPragma = mainArg.Symbol.SearchPragma("shiftindexes")
                If pragma IsNot Nothing AndAlso pragma.Arguments.Length > iter + 1 AndAlso
                   Not IsAnyOf(pragma.Arguments(iter + 1), String.Empty, "0") Then
                    Dim oldBase As String = pragma.Arguments(iter + 1)
                    If IsNumeric(argExpr) AndAlso IsNumeric(oldBase) Then
                        argExpr = (CInt(argExpr) - CInt(oldBase)).ToString()
                    ElseIf IsNumeric(argExpr) OrElse Regex.IsMatch(argExpr, pragma.Arguments(0), RegexOptions.IgnoreCase) Then
                        argExpr = argExpr & " - " & oldBase
                    End If
                End If
            End If

            ' convert a late-bound type into a typed value if required
            If paramSymb IsNot Nothing AndAlso paramSymb.Kind = SymbolKind.Parameter Then
                argExpr = ConvertAssignmentValue(argExpr, arg.Kind, arg, paramSymb, Nothing)
            End If
            ' missing arguments are rendered as empty
            If arg.Symbol Is VBSymbols.MissingValueSymbol AndAlso
               (Not forceByVal OrElse methodSymb.IsLateBoundMethod) Then
                argExpr = String.Empty
            End If

            ' decide if the method arg. can be converted into a ByVal6() method, to avoid a real side effect
            Dim forceFieldByVal As Boolean = False
            ' Special variant values are checked like variables, so they can be wrapped in ByVal6
            ' when passed to a byref parameter.
            Dim isSpecialVariant As Boolean = IsAnyOf(argExpr, "Null6", "Empty6", "Missing6")
            If CanBePassedByReference(argExpr) OrElse isSpecialVariant Then
                If paramSymb IsNot Nothing Then
                    forceFieldByVal = Not paramSymb.RendersAsByVal
                ElseIf paramSymb Is Nothing AndAlso methodSymb.IsLateBoundMethod() AndAlso
                       methodArg IsNot Nothing AndAlso methodArg.Symbol IsNot Nothing Then
                    ' search a positional byref argument in a field definition
                    forceFieldByVal = methodArg.Symbol.IsLateBoundByrefParameter(methodSymb.Name, iter, Nothing)
                End If
            End If
            If forceFieldByVal Then
                ' only wrap class fields for parameters that could write back to the field
                Dim rightmostSymb As VBSymbol = arg.GetRightmostOperand.Symbol, skipClassField As Boolean = False
                If arg.Symbol.Name = "." Then
                    Dim subFieldSymbol As VBSymbol = arg.Operands(0).Symbol
                    If rightmostSymb.Parent Is Nothing OrElse rightmostSymb.Parent.Kind <> SymbolKind.Type Then
                        If rightmostSymb.Kind = SymbolKind.ClassVar OrElse
                           (rightmostSymb.Kind = SymbolKind.Property AndAlso Not rightmostSymb.TestModifiers(SymbolModifiers.ReadOnly)) Then
                            If rightmostSymb.Parent Is Nothing OrElse rightmostSymb.Parent.Kind <> SymbolKind.Module Then
                                skipClassField = True
                            End If
                        ElseIf subFieldSymbol.IsObject OrElse subFieldSymbol.IsVB6Variant Then
                            Dim pragma As VBPragma = subFieldSymbol.SearchPragma("lateboundproperties")
                            If pragma IsNot Nothing AndAlso
                               ParseHelpers.IsWordMatch(arg.Operands(1).Symbol.Name, pragma.Arguments(0)) AndAlso
                               ParseHelpers.IsWordMatch(subFieldSymbol.Name, pragma.Arguments(1)) Then
                                skipClassField = True
                            End If
                        End If
                    End If
                ElseIf isSpecialVariant Then
                    ' Null6, Empty6 and Missing6 are always passed through ByVal6 when the
                    ' parameter may be byref.
                    skipClassField = True
                End If

                If skipClassField Then
                    argExpr = WrapArgumentText("ByVal6", argExpr)
                End If
            End If

            ' render named arguments
            If argName.Length > 0 Then argExpr = FormatCode("§0:=§1", argName, argExpr)

            ' A separator is added even when the previous argument was rendered empty, so missing
            ' arguments keep their position, as in "f(a, , c)". No comma goes after an opening "("
            ' or before a text that starts with ")".
            If iter > 0 AndAlso Not argString.EndsWithChar("("c) AndAlso Not argExpr.StartsWithChar(")"c) Then
                argString &= ", "
            End If
            argString &= argExpr
        Next

        ' A call with no arguments gets no parentheses when the method has no parent.
        If argString.Length <= 0 AndAlso methodSymb.Parent Is Nothing Then Return argString

        Return EmbedInParenthesis(argString)
    End Function

    Private Function ConvertResourceReference(ByVal text As String, ByVal symb As VBSymbol, ByVal mainArg As VBArgument) As String
        If mainArg.Operands.Count < 1 Then Return text

        Dim idExpr As Object = Nothing
        Try
            ' Evaluation failures are swallowed. idExpr then stays Nothing and the warning path is
            ' taken.
            idExpr = mainArg.Operands(0).Evaluate(_projectItem, ArgumentKind.Scalar, True)
        Catch ex As Exception
            ' if the expression can't be evaluated, leave idExpr as Nothing
        End Try

        ' retrieve the 2nd parameter of the method, convert it into the standard resource suffix
        Dim resType As String = Nothing
        If mainArg.Operands.Count >= 2 Then
            Dim paramSymb As VBSymbol = mainArg.Operands(1).Symbol
            If paramSymb.Kind = SymbolKind.Literal Then
                resType = paramSymb.Name
            ElseIf paramSymb.Kind = SymbolKind.Const Then
                resType = paramSymb.Value.ToString()
            ElseIf paramSymb.Kind = SymbolKind.EnumItem AndAlso paramSymb.Parent.Name = "LoadResConstants" Then
                Select Case paramSymb.Name
                    Case "vbResBitmap"
                        resType = "0"
                    Case "vbResIcon"
                        resType = "1"
                    Case "vbResCursor"
                        resType = "2"
                End Select
            End If
        End If
        Dim resSuffix As String = String.Empty, warningID As VB6WarningID
        Select Case symb.Name
            Case "LoadResString"
                resSuffix = "str"
                warningID = VB6WarningID.ResourceStringConverted
            Case "LoadResPicture"
                ' Choose is 1-based, so "0" maps to bmp, "1" to ico and "2" to cur. Other values
                ' leave the suffix empty and raise the warning below.
                If IsAnyOfChar(resType, "0"c, "1"c, "2"c) Then
                    resSuffix = Interaction.Choose(CInt(resType) + 1, "bmp", "ico", "cur").ToString()
                End If
                warningID = VB6WarningID.ResourcePictureConverted
            Case "LoadResData"
                If IsAnyOfChar(resType, "1"c, "2"c, "3"c, "6"c) Then _
                    resSuffix = Interaction.Choose(CInt(resType), "cur", "bmp", "ico", Nothing, Nothing, "str").ToString()
                warningID = VB6WarningID.ResourceDataConverted
        End Select

        ' The resource name joins the suffix and the evaluated id, for example
        ' "My.Resources.str101" for string 101.
        If idExpr IsNot Nothing AndAlso resSuffix.Length > 0 Then
            text = GenerateResourceReference(resSuffix, idExpr)
        Else
            _codeGenerator.AppendWarning(warningID)
        End If

        ' show a migration warning in case of cur or ico resource
        If resSuffix = "cur" Then
            _codeGenerator.AppendWarning(VB6WarningID.ResourceNotMigrated)
        ElseIf resSuffix = "ico" Then
            ' mark it in the migration report
            _codeGenerator.SetPendingIconWarning()
        End If

        Return text
    End Function

    Private Function ConvertTypeArgument(ByVal arg As VBArgument, Optional ByVal followsNewOperator As Boolean = False) As String
        Return _codeGenerator.ConvertSymbolType(arg.Symbol, True, followsNewOperator, False)
    End Function

    ' convert argument to a Double, adding parenthesis around additions, subtractions, etc
    Private Function GenerateDateToDouble(ByVal argText As String, Optional ByVal toSymb As VBSymbol = Nothing) As String
        ' handle special case of an empty date
        If argText = "EmptyDate6" Then Return "0"

        ' operator precedence may be lost after conversion, so add parenthesis if required
        Dim tokens As String() = ParseHelpers.GetTokens(argText, False)
        ' Only arithmetic operators trigger the extra parentheses. A concatenation with "&" does
        ' not.
        If ParseHelpers.FindToken(tokens, 0, "+", "-", "*", "/", "\") >= 0 Then
            argText = EmbedInParenthesis(argText)
        End If
        Return WrapArgumentText("DateToDouble6", argText, toSymb)
    End Function

    'convert from type double to type date
    Private Function GenerateDoubleToDate(ByVal argText As String, Optional ByVal toSymb As VBSymbol = Nothing) As String
        ' a zero value becomes an empty date
        If argText = "0" Then Return "EmptyDate6"
        Return WrapArgumentText("DoubleToDate6", argText, toSymb)
    End Function

    ' build a reference to a project resource
    Private Function GenerateResourceReference(ByVal prefix As String, ByVal resId As Object) As String
        Return FormatString("My.Resources.§0§1", prefix, resId)
    End Function

    Private Function ProjectItemPrefixToSolveTypeAmbiguity(ByVal symbol As VBSymbol) As String
        ' solve the ambiguity between a private type of the current project item and a symbol
        ' of another project item with the same name, by prefixing the project item name
        Dim symbProjItem As VBSymbol = symbol.GetProjectItemSymbol
        If symbProjItem IsNot _projectItem.Symbol AndAlso _projectItem.PrivateTypes.ContainsKey(symbol.NetName) Then
            ' The project item name is prefixed only when a private type of the current item has
            ' the same name.
            Return symbProjItem.NetName & "."
        End If
        Return String.Empty
    End Function

    ' Note: refOutPrefix is inserted before the argument inside the wrapping method call
    ' Note: toSymb is not Nothing only when passing an argument to another method
    Private Function WrapArgumentText(ByVal wrappingMethod As String, ByVal argText As String,
                                      Optional ByVal toSymb As VBSymbol = Nothing, Optional ByVal refOutPrefix As String = "") As String
        ' The warning applies only when a byref parameter of another method would receive a
        ' wrapped expression in place of a variable.
        If toSymb IsNot Nothing AndAlso toSymb.Kind = SymbolKind.Parameter AndAlso
           Not toSymb.RendersAsByVal AndAlso CanBePassedByReference(argText) AndAlso
           _projectItem.PeekSymbol IsNot toSymb.Parent Then
            _codeGenerator.AppendWarning(VB6WarningID.SpecialTypePassedByReference, wrappingMethod, argText)
        End If

        ' remove the ByVal6() method already present
        Dim match As Match = Regex.Match(argText, "^(" & Types.VB6Helpers.Name & "\.ByVal|ByVal6)\((?<value>[^)]+)\)$")
        If match.Success Then argText = match.Groups("value").Value
        ' Method templates containing "§" are expanded before use.
        If wrappingMethod.ContainsChar("§"c) Then wrappingMethod = FormatCode(wrappingMethod)
        Return FormatCode("§0(§1§2)", wrappingMethod, refOutPrefix, argText)
    End Function

    ' wrap the enum arg only in case of comparison between an enum and a variant
    Private Sub WrapEnumIfWithVariant(ByRef argText1 As String, ByRef argText2 As String, ByVal arg1 As VBArgument, ByVal arg2 As VBArgument)
        Dim leftSymb As VBSymbol = arg1.GetRightmostOperand.Symbol
        Dim rightSymb As VBSymbol = arg2.GetRightmostOperand.Symbol
        Dim projItemSymb As VBSymbol = _projectItem.PeekSymbol

        ' Only one side is wrapped, and arg1 is checked first. A side that already starts with
        ' "CInt(" is left alone, so the wrapper is not doubled.
        If leftSymb.IsEnumValue AndAlso Not argText1.StartsWith("CInt(", StringComparison.Ordinal) Then
            If argText2.Contains("CVar6(") OrElse
               arg2.IsVB6Variant OrElse arg2.IsLateBoundVariantMember(projItemSymb, False) Then
                argText1 = WrapArgumentText("CInt", argText1, Nothing, String.Empty)
            End If
        ElseIf rightSymb.IsEnumValue AndAlso Not argText2.StartsWith("CInt(", StringComparison.Ordinal) Then
            If argText1.Contains("CVar6(") OrElse
               arg1.IsVB6Variant OrElse arg1.IsLateBoundVariantMember(projItemSymb, False) Then
                argText2 = WrapArgumentText("CInt", argText2, Nothing, String.Empty)
            End If
        End If
    End Sub
End Class
