' Represents a parsed expression as a tree: each node holds a symbol, an argument kind and an
' ordered list of operand nodes, and the class folds constant trees into values, infers type names
' or type symbols, and queries the tree's shape. Text enters through Parse, which tokenizes it and
' builds the tree with ExpressionParser; Evaluate walks that tree recursively, re-parsing the
' stored text of constants and enum items through the shared Evaluate overload.
' GetRightmostOperand is shared by GetTypeName, IsArray and IsLateBoundVariantMember to step past
' member access, With and parenthesis nodes down to the member actually named. Nodes are compared
' by reference to their symbols, so the same VBSymbol instance must be used to match.
Option Explicit On
Option Infer Off
Option Strict On

Imports VBLibrary
Imports VBMigration.VBSymbols

''' <summary>
''' The debugger display shows the symbol name followed by the argument kind, which helps when
''' inspecting large operand trees.
''' </summary>
<DebuggerDisplay("{Symbol.Name} [{Kind}]")>
Public Class VBArgument
    'A literal value can be a constant, a reference to a non-literal value
    'or an operator operating on one or more arguments (i.e. expression)
    Public Symbol As VBSymbol
    ''' <summary>
    ''' Read by other code to tell scalars from expressions; Evaluate and GetTypeName branch on
    ''' Symbol.Kind, not on this field.
    ''' </summary>
    Public Kind As ArgumentKind
    ''' <summary>
    ''' The list reference is fixed but its contents are not; for operator nodes, index 0 is the
    ''' left or only operand and index 1 is the right one, which every method here assumes.
    ''' </summary>
    Public ReadOnly Operands As New List(Of VBArgument)

    ''' <summary>
    ''' Leaf constructor; operands, if any, must be added to Operands afterwards.
    ''' </summary>
    Public Sub New(symbol As VBSymbol, Optional kind As ArgumentKind = ArgumentKind.Scalar)
        Me.Symbol = symbol
        Me.Kind = kind
    End Sub

    ''' <summary>
    ''' Operator constructor: the node is always marked as an Expression, and a Nothing operand is
    ''' skipped, so passing only leftOp yields a one-operand (unary) node.
    ''' </summary>
    Public Sub New(symbol As VBSymbol, leftOp As VBArgument, Optional rightOp As VBArgument = Nothing)
        Me.New(symbol, ArgumentKind.Expression)
        If leftOp IsNot Nothing Then Operands.Add(leftOp)
        If rightOp IsNot Nothing Then Operands.Add(rightOp)
    End Sub

    ''' <summary>
    ''' Parses the text starting at token 0 (i is left at its default of 0) and renders the tree
    ''' back as converted source text through ExpressionConverter, with no evaluation taking place.
    ''' </summary>
    Public Shared Function ConvertConstantExpression(text As String, prjItem As VBProjectItem) As String
        Dim tokens() As String = ParseHelpers.GetTokens(text, False)
        Dim parser As New ExpressionParser(prjItem)
        Dim i As Integer
        Dim argument As VBArgument = parser.ParseArgument(tokens, i, ArgumentKind.Scalar, 0)
        Dim generator As New CodeGenerator(prjItem)
        Dim converter As New ExpressionConverter(generator)
        ConvertConstantExpression = converter.ConvertArgument(argument, ArgumentKind.Expression, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Folds the tree into a value when it is made only of literals, constants, enum items and
    ''' supported operators or functions; anything else falls through to the end, which returns 0 or
    ''' throws when throwOnError is set.
    ''' </summary>
    Public Function Evaluate(prjItem As VBProjectItem, Optional argKind As ArgumentKind = ArgumentKind.Scalar,
                             Optional throwOnError As Boolean = False) As Object
        'Get the symbol value.
        If Symbol.Kind = SymbolKind.Literal OrElse IsAnyOf(Symbol.Name, "Nothing", "Empty", "Null") Then
            ' The names Nothing, Empty and Null are handled here before any Kind dispatch, so they
            ' never reach the Const branch.
            Return Symbol.GetLiteralValue()
        ElseIf Symbol.Value IsNot Nothing AndAlso IsAnyOf(Symbol.Value.ToString(), "Nothing", "Empty", "Null") Then
            ' A symbol whose stored value is one of those names returns that name as a string
            ' rather than a runtime value.
            Return Symbol.Value.ToString()
        End If
        Select Case Symbol.Kind
            ' Constants store their defining text; it is re-parsed and evaluated, so a constant
            ' defined from other constants resolves recursively, though the nested call never
            ' throws and yields 0 on failure.
            Case SymbolKind.Const, SymbolKind.CompilerConst
                Dim text As String = Symbol.Value.ToString()
                Return Evaluate(text, prjItem, ArgumentKind.Expression, False)

            Case SymbolKind.ClassVar
                If TypeOf Symbol.Value Is VB6TranslateAttribute Then
                    ' A class variable carrying a VB6TranslateAttribute yields the attribute's
                    ' constant instead of the raw value.
                    Return DirectCast(Symbol.Value, VB6TranslateAttribute).ConstantValue
                Else
                    Return Symbol.Value
                End If

            Case SymbolKind.EnumItem
                Return EvaluateEnum(Symbol, prjItem)

            Case SymbolKind.UnaryOperator
                ' Unary operands are always evaluated as expressions, whatever argKind was
                ' requested.
                Dim operandValue As Object = Operands(0).Evaluate(prjItem, ArgumentKind.Expression, throwOnError)
                Select Case Symbol.Name
                    ' Unary plus and minus are named with a trailing § so they are distinct from
                    ' the binary operators of the same sign.
                    Case "+§"
                        Return operandValue
                    Case "-§"
                        ' Negation goes through Double and is converted back to the operand's
                        ' runtime type, e.g. an Integer 3 becomes -3.0 and then Integer -3.
                        Return Convert.ChangeType(-CDbl(operandValue), operandValue.GetType())
                    Case "not"
                        ' Not is applied bitwise to the Integer value, matching VB's numeric Not:
                        ' 0 gives -1.
                        Return Not CInt(operandValue)
                    Case "("
                        Return operandValue
                End Select

            Case SymbolKind.BinaryOperator
                ' Both sides are evaluated before the operator is examined, so a non-constant side
                ' yields 0 and the fold continues with it.
                Dim leftValue As Object = Operands(0).Evaluate(prjItem, argKind, throwOnError)
                Dim rightValue As Object = Operands(1).Evaluate(prjItem, argKind, throwOnError)
                ' In compiler directives, both operands of the operators
                ' ParseHelpers.IsBooleanOperator accepts are lowercased after FixNullString, so
                ' text such as True and true compare as equal.
                If argKind = ArgumentKind.CompilerDirective AndAlso ParseHelpers.IsBooleanOperator(Symbol.Name) Then
                    leftValue = FixNullString(leftValue).ToLower()
                    rightValue = FixNullString(rightValue).ToLower()
                End If
                Select Case Symbol.Name
                    Case "^"
                        Return CDbl(leftValue) ^ CDbl(rightValue)
                    Case "+"
                        ' Numeric operands are added through Double, and PromoteValueType is given
                        ' both runtime types to choose the result's type; otherwise + concatenates
                        ' like &.
                        If IsNumeric(leftValue) AndAlso IsNumeric(rightValue) Then
                            Return PromoteValueType(CDbl(leftValue) + CDbl(rightValue), leftValue.GetType(),
                                                    rightValue.GetType())
                        Else
                            Return CStr(leftValue) & CStr(rightValue)
                        End If
                    Case "&"
                        Return CStr(leftValue) & CStr(rightValue)
                    Case "-"
                        Return PromoteValueType(CDbl(leftValue) - CDbl(rightValue), leftValue.GetType(),
                                                rightValue.GetType())
                    Case "*"
                        Return PromoteValueType(CDbl(leftValue) * CDbl(rightValue), leftValue.GetType(),
                                                rightValue.GetType())
                    Case "/"
                        ' Floating division always returns a Double, while the integer division
                        ' below converts both sides to Integer first.
                        Return CDbl(leftValue) / CDbl(rightValue)
                    Case "\"
                        Return CInt(leftValue) \ CInt(rightValue)
                    Case "mod"
                        Return PromoteValueType(CDbl(leftValue) Mod CDbl(rightValue), leftValue.GetType(),
                                                rightValue.GetType())
                    Case "and"
                        Return CInt(leftValue) And CInt(rightValue)
                    Case "or"
                        Return CInt(leftValue) Or CInt(rightValue)
                    Case "xor"
                        Return CInt(leftValue) Xor CInt(rightValue)
                    Case "eqv"
                        ' Eqv is computed as the bitwise Not of Xor and then turned into a
                        ' Boolean, so any nonzero result is True.
                        Return CBool(Not (CInt(leftValue) Xor CInt(rightValue)))
                    Case "imp"
                        ' Imp is Not left Or right; e.g. 0 Imp 0 gives -1 Or 0 = -1, hence True.
                        Return CBool((Not CInt(leftValue) Or CInt(rightValue)))
                    Case "="
                        ' Equality and inequality always compare the string forms, even when both
                        ' sides are numeric.
                        Return CStr(leftValue) = CStr(rightValue)
                    Case "<>"
                        Return CStr(leftValue) <> CStr(rightValue)
                    Case "<"
                        ' Ordering comparisons are numeric only when both sides pass IsNumeric;
                        ' otherwise they compare strings, where "10" sorts before "9".
                        If IsNumeric(leftValue) AndAlso IsNumeric(rightValue) Then
                            Return CDbl(leftValue) < CDbl(rightValue)
                        Else
                            Return (CStr(leftValue) < CStr(rightValue))
                        End If
                    Case ">"
                        If IsNumeric(leftValue) AndAlso IsNumeric(rightValue) Then
                            Return CDbl(leftValue) > CDbl(rightValue)
                        Else
                            Return (CStr(leftValue) > CStr(rightValue))
                        End If
                    Case "<="
                        If IsNumeric(leftValue) AndAlso IsNumeric(rightValue) Then
                            Return CDbl(leftValue) <= CDbl(rightValue)
                        Else
                            Return (CStr(leftValue) <= CStr(rightValue))
                        End If
                    Case ">="
                        If IsNumeric(leftValue) AndAlso IsNumeric(rightValue) Then
                            Return CDbl(leftValue) >= CDbl(rightValue)
                        Else
                            Return (CStr(leftValue) >= CStr(rightValue))
                        End If
                End Select

            Case SymbolKind.Function
                ' Only single-argument calls to Len, LenB, Abs and Sgn are folded; the name is
                ' matched case-insensitively.
                If Operands.Count = 1 Then
                    Dim operandValue As Object = Operands(0).Evaluate(prjItem, argKind, throwOnError)
                    Select Case Symbol.Name.ToLower()
                        Case "len"
                            Return Len(CStr(operandValue))
                        Case "lenb"
                            ' LenB counts two bytes per character, so "abc" gives 6.
                            Return Len(CStr(operandValue)) * 2
                        Case "abs"
                            ' Abs keeps the operand's runtime type, as negation does above.
                            Return Convert.ChangeType(Math.Abs(CDbl(operandValue)), operandValue.GetType())
                        Case "sgn"
                            Return Math.Sign(CDbl(operandValue))
                    End Select
                End If
        End Select
        If ConditionalBreak(1) Then Debugger.Break()
        ' Reached for non-constant symbols, unknown operators and unsupported functions.
        If throwOnError Then Throw New ArgumentException("Non-constant expression")
        Return 0
    End Function

    ''' <summary>
    ''' Parses the text and evaluates it without throwing; invalidAsCompileTimeExpression receives
    ''' the parser's flag through ByRef.
    ''' </summary>
    Public Shared Function Evaluate(text As String, prjItem As VBProjectItem, Optional ByVal argKind As ArgumentKind = ArgumentKind.Scalar,
                                    Optional ByRef invalidAsCompileTimeExpression As Boolean = False) As Object
        Return VBArgument.Parse(text, prjItem, argKind, invalidAsCompileTimeExpression).Evaluate(prjItem, argKind, False)
    End Function

    ''' <summary>
    ''' Same evaluation as above, with the value rendered back to source text by
    ''' TranslateHelpers.RenderConstantValue.
    ''' </summary>
    Public Shared Function EvaluateAndRender(text As String, prjItem As VBProjectItem, Optional argKind As ArgumentKind = ArgumentKind.Scalar,
                                             Optional ByRef invalidAsCompileTimeExpression As Boolean = False) As String
        Return TranslateHelpers.RenderConstantValue(Evaluate(text, prjItem, argKind, invalidAsCompileTimeExpression))
    End Function

    Private Shared Function EvaluateEnum(symbol As VBSymbol, prjItem As VBProjectItem) As Integer
        'Enum item can either have a value defined, or not.
        'If has a value, try to evaluate it (normally should evaluate to a const value), else
        'add 1 to the value of the preceding item. We need to cycle through the previous items
        'until one with a defined (hard coded) value is found.
        If symbol.Value IsNot Nothing AndAlso symbol.Value.ToString().Length > 0 Then
            Dim text As String = symbol.Value.ToString()
            ' An explicit value is evaluated as an expression and converted to Integer, so it may
            ' refer to other constants or enum items.
            Return CInt(Evaluate(text, prjItem, ArgumentKind.Expression, False))
        Else
            Dim offset As Integer = 0
            Dim lastWithValue As VBSymbol = Nothing
            ' offset counts the items walked since the last one with an explicit value and is
            ' reset to 0 on such an item. Example: A = 5, B, C gives C the value EvaluateEnum(A) +
            ' 2 = 7.
            For Each it As VBSymbol In symbol.Parent.Symbols
                offset += 1
                If it Is symbol Then
                    If lastWithValue Is Nothing Then
                        ' With no explicit value before it, an item's value is its zero-based
                        ' position, e.g. the third item gives 2.
                        Return offset - 1
                    Else
                        Return EvaluateEnum(lastWithValue, prjItem) + offset
                    End If
                Else
                    If it.Value IsNot Nothing AndAlso it.Value.ToString().Length > 0 Then
                        lastWithValue = it
                        offset = 0
                    End If
                End If
            Next
        End If
        If ConditionalBreak(1) Then Debugger.Break()
        ' Reached only if the symbol is not found among its parent's symbols.
        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 when this node's own symbol matches and otherwise the index of the first top-level
    ''' operand that holds the symbol, or -1 when none does.
    ''' </summary>
    Public Function FindSymbol(symb As VBSymbol, recurse As Boolean) As Integer
        If Symbol Is symb Then Return 0
        For i As Integer = 0 To Operands.Count - 1
            Dim op As VBArgument = Operands(i)
            If op.Symbol Is symb Then
                Return i
            ElseIf op.Symbol IsNot Nothing Then
                ' For a named argument (":="), the symbol is looked up in operand 1 of that node,
                ' and the index of the named argument itself is returned.
                If op.Symbol.Name = ":=" AndAlso (op.Operands(1).Symbol Is symb) Then
                    Return i
                ElseIf recurse AndAlso op.FindSymbol(symb, recurse) >= 0 Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Collects symbols depth-first into one shared collection; AddIfMissing keeps each symbol
    ''' once, with this node's symbol added before its operands'.
    ''' </summary>
    Public Function GetAllSymbols(Optional symbols As VBSymbolCollection = Nothing) As VBSymbolCollection
        If symbols Is Nothing Then symbols = New VBSymbolCollection()
        symbols.AddIfMissing(Symbol)
        For Each op As VBArgument In Operands
            op.GetAllSymbols(symbols)
        Next
        Return symbols
    End Function

    Public Function GetDefaultSymbol(prjItem As VBProjectItem, emptyName As Boolean) As VBSymbol
        If Symbol.IsArray() Then
            ' An array named with no operands denotes the whole array, so no default member is
            ' looked up.
            If Operands.Count = 0 Then
                Return Nothing
            End If
            ' For an array-returning function or property, a default member is looked up only when
            ' some operand's symbol is named ")(".
            If Symbol.IsFunctionOrProperty() Then
                Dim isArg As Boolean = False
                For Each op As VBArgument In Operands
                    If op.Symbol.Name = ")(" Then
                        isArg = True
                    End If
                Next
                If Not isArg Then
                    Return Nothing
                End If
            End If
        End If
        Return Symbol.GetDefaultSymbol(prjItem, emptyName)
    End Function

    ''' <summary>
    ''' Descends through member access, With and parenthesis nodes to the node actually named. For a
    ''' tree .(a, .(b, c)) it returns c with parentArg set to b; crossing a With or parenthesis node
    ''' resets parentArg to Nothing.
    ''' </summary>
    Public Function GetRightmostOperand(Optional ByRef parentArg As VBArgument = Nothing) As VBArgument
        Dim arg As VBArgument = Me
        Do
            If arg.Symbol.Name = "." Then
                parentArg = arg.Operands(0)
                arg = arg.Operands(1)
            ElseIf arg.Symbol.Kind = SymbolKind.WithOperator Then
                arg = arg.Operands(0)
                parentArg = Nothing
            ElseIf arg.Symbol.Name = "(" Then
                arg = arg.Operands(0)
                parentArg = Nothing
            Else
                Exit Do
            End If
        Loop
        Return arg
    End Function

    Public Function GetTypeName(prjItem As VBProjectItem, pendingSymbols As Stack(Of VBSymbol)) As String
        Dim sym As VBSymbol = Me.Symbol
        Dim name As String = sym.Name
        Dim symKind As SymbolKind = sym.Kind
        Dim value As Object = sym.Value
        ' Select Case True tests these cases in order and takes the first that holds, so the
        ' special names win over every other check.
        Select Case True
            Case IsAnyOf(name, "Nothing", "Empty", "Null")
                Return "Object"
            Case sym.IsClass()
                Dim typeName As String = sym.FullName
                ' A class whose full name is qualified is returned as is; otherwise its .NET name
                ' is used.
                If ContainsChar(typeName, "."c) Then
                    Return typeName
                Else
                    Return sym.NetName
                End If
            Case symKind = SymbolKind.Literal
                Return GetConstantTypeName(sym.GetLiteralValue(), True)
            Case value IsNot Nothing AndAlso
                 IsAnyOf(value.ToString(), "Nothing", "Empty", "Null")
                Return "Object"
        End Select
        Select Case symKind
            Case SymbolKind.Const, SymbolKind.CompilerConst
                ' A constant's type is taken from the value its text evaluates to, so an
                ' expression such as 1 + 2.5 gives the type name of a Double.
                Dim constantValue As Object = Evaluate(value.ToString(), prjItem,
                                                  ArgumentKind.Expression, False)
                Return GetConstantTypeName(constantValue, True)
            Case SymbolKind.Enum, SymbolKind.EnumItem
                Return "Integer"
            Case SymbolKind.UnaryOperator
                ' Operand types come from the rightmost operand, so a member chain contributes the
                ' type of its last member.
                Dim rightType As String = Operands(0).GetRightmostOperand().GetTypeName(prjItem, pendingSymbols)
                Select Case Symbol.Name
                    Case "+§", "-§"
                        Return rightType
                    Case "not"
                        ' Not keeps Short and Boolean and widens anything else to Integer.
                        Return If(IsAnyOf(rightType, "Short", "Boolean"), rightType, "Integer")
                    Case "("
                        Return rightType
                    Case "addressof"
                        Return "Integer"
                    Case "new"
                        Return rightType
                End Select
            Case SymbolKind.BinaryOperator
                Dim leftType As String =  Operands(0).GetRightmostOperand().GetTypeName(prjItem, pendingSymbols)
                Dim rightType As String =  Operands(1).GetRightmostOperand().GetTypeName(prjItem, pendingSymbols)
                Select Case name
                    Case "^", "/"
                        Return "Double"
                    Case "+"
                        If leftType = "String" AndAlso
                           rightType = "String" Then
                            Return "String"
                        Else
                            Return PromoteTypeName(leftType, rightType, True, Nothing)
                        End If
                    Case "-", "*"
                        Return PromoteTypeName(leftType, rightType, True, Nothing)
                    Case "\", "mod"
                        ' Integer division and Mod give Short when the promoted operand type is
                        ' Short, Boolean or Byte, e.g. Byte \ Byte gives Short; otherwise Integer.
                        If IsAnyOf(PromoteTypeName(leftType, rightType, True, Nothing), "Short", "Boolean", "Byte") Then
                            Return "Short"
                        Else
                            Return "Integer"
                        End If
                    Case "and", "or", "xor"
                        leftType = PromoteTypeName(leftType, rightType, True, Nothing)
                        Return If(IsAnyOf(leftType, "Short", "Boolean", "Byte"), leftType, "Integer")
                    Case "imp", "eqv", "=", "<>", "<", "<=", ">", ">=", "like", "typeof", "is"
                        Return "Boolean"
                    Case "&"
                        Return "String"
                    Case "."
                        ' The left type is resolved by name, then through the symbol of the left
                        ' side's rightmost operand when the name fails.
                        Dim typeSymb As VBSymbol = prjItem.FindTypeSymbol(leftType, Nothing)
                        If typeSymb Is Nothing Then
                            typeSymb = Operands(0).GetRightmostOperand().Symbol.EvalTypeSymbol(prjItem)
                        End If
                        'If we can't resolve the left type then keep the default right argument (?)
                        Dim rightArg As VBArgument = Operands(1)
                        ' Walks a nested member chain one member at a time, resolving each member
                        ' within the current type; a member that cannot be found makes the result
                        ' Variant.
                        Do While typeSymb IsNot Nothing AndAlso rightArg.Symbol.Name = "."
                            Dim itemSymb As VBSymbol = prjItem.FindSymbol(rightArg.Operands(0).Symbol.Name, typeSymb, False, Nothing, "")
                            If itemSymb Is Nothing Then
                                Return "Variant"
                            Else
                                typeSymb = itemSymb.EvalTypeSymbol(prjItem)
                                rightArg = rightArg.Operands(1)
                            End If
                        Loop
                        If typeSymb IsNot Nothing Then
                            ' The last member is resolved in the final type and its inferred type
                            ' name is returned.
                            Dim dotSymb As VBSymbol = prjItem.FindSymbol(rightArg.Symbol.Name, typeSymb, False, Nothing, "")
                            If dotSymb IsNot Nothing Then
                                Return dotSymb.EvalInferredTypeName(prjItem)
                            End If
                        End If
                        ' When the chain cannot be resolved, the right operand's type is used only
                        ' if this symbol has no type name of its own.
                        If sym.TypeName = String.Empty AndAlso rightType <> String.Empty Then
                            Return rightType
                        End If
                End Select
            Case SymbolKind.Property, SymbolKind.Function, SymbolKind.ClassVar,
                 SymbolKind.LocalVar, SymbolKind.Parameter
                ' A bare array reference (no operands) asks for the type without applying
                ' arguments, giving the array type rather than its element type.
                Dim includeArgs As Boolean = Not sym.IsArray() OrElse Operands.Count > 0
                Return sym.EvalInferredTypeName(prjItem, Nothing, pendingSymbols, includeArgs)
            Case SymbolKind.Component
                Return ConvertTypeNameToNetTypeName(sym.TypeName)
            ' The kinds listed here with no body fall through to the symbol's declared type name
            ' after End Select.
            Case SymbolKind.PropertyGet
            Case SymbolKind.PropertyLet
            Case SymbolKind.PropertySet
            Case SymbolKind.Event
            Case SymbolKind.Label
            Case SymbolKind.TypeItem
            Case SymbolKind.Literal
            Case SymbolKind.Implements
            Case SymbolKind.PrimitiveType
            Case SymbolKind.WithOperator
        End Select
        Return sym.TypeName
    End Function

    ''' <summary>
    ''' Maps the tree to one of the VB6 type symbols rather than a type name; unhandled cases return
    ''' Nothing.
    ''' </summary>
    Public Function GetTypeSymbol(prjItem As VBProjectItem) As VBSymbol
        Select Case Symbol.Kind
            Case SymbolKind.ClassVar, SymbolKind.LocalVar, SymbolKind.Parameter,
                 SymbolKind.Property, SymbolKind.Function, SymbolKind.Const, SymbolKind.Literal, SymbolKind.TypeItem,
                 SymbolKind.Component
                Return Symbol.EvalTypeSymbol(prjItem)
            Case SymbolKind.EnumItem
                Return VB6Integer
            Case SymbolKind.UnaryOperator
                Select Case Symbol.Name
                    ' These unary forms and parentheses pass the operand's type through unchanged.
                    Case "+§", "-§", "byval", "("
                        Return Operands(0).GetTypeSymbol(prjItem)
                    Case "not"
                        Return VB6Long
                    Case "typeof", "is"
                        Return VB6Boolean
                    Case "addressof"
                        Return VB6Long
                    Case "new"
                        Return VB6Object
                End Select
            Case SymbolKind.BinaryOperator
                Dim leftType As VBSymbol = Operands(0).GetTypeSymbol(prjItem)
                Dim rightType As VBSymbol = Operands(1).GetTypeSymbol(prjItem)
                Select Case Symbol.Name
                    ' Member access and named arguments take the type of their right side.
                    Case ".", ":="
                        Return rightType
                    Case "+", "-", "*"
                        ' String + String stays String; otherwise the result is Long unless either
                        ' side is Single, Double or Variant, e.g. Integer * Single gives Double.
                        If Symbol.Name = "+" AndAlso EqualStrings(leftType.Name, "String") AndAlso EqualStrings(rightType.Name, "String") Then
                            Return VB6String
                        Else
                            If Not IsAnyOf(leftType.Name, "Single", "Double", "Variant") AndAlso Not IsAnyOf(rightType.Name, "Single", "Double", "Variant") Then
                                Return VB6Long
                            Else
                                Return VB6Double
                            End If
                        End If

                    Case "\", "mod", "and", "or", "xor"
                        Return VB6Long
                    Case "/", "^"
                        Return VB6Double
                    Case "=", "<>", ">", ">=", "<", "<=", "imp", "eqv", "like"
                        Return VB6Boolean
                    Case "&"
                        Return VB6String
                End Select
            Case SymbolKind.WithOperator
                Return Operands(0).GetTypeSymbol(prjItem)
            Case SymbolKind.CompilerConst
                Return Symbol.EvalTypeSymbol(prjItem)
        End Select
        If ConditionalBreak(0) Then Debugger.Break()
        Return Nothing
    End Function

    ''' <summary>
    ''' True when the named member is an array referenced as a whole (no operands) or an
    ''' array-returning function or property; parentArg receives the object before the last dot.
    ''' </summary>
    Public Function IsArray(Optional ByRef parentArg As VBArgument = Nothing) As Boolean
        Dim op As VBArgument = GetRightmostOperand(parentArg)
        Dim useSymb As VBSymbol = op.Symbol
        Return useSymb.IsArray() AndAlso (op.Operands.Count = 0 OrElse
                    useSymb.IsKindOf(SymbolKind.Function, SymbolKind.Property))
    End Function

    Public Function IsLateBoundVariantMember(context As VBSymbol, Optional checkEmptyReturnValues As Boolean = False) As Boolean
        If Symbol.Name <> "." Then Return False
        Dim pragma As VBPragma = context.SearchPragma("lateboundvariantmembers")
        If pragma Is Nothing Then Return False
        Dim beforeDot As VBArgument = Nothing
        Dim rightOp As VBArgument = GetRightmostOperand(beforeDot)
        'Ensure argument before Dot is a Variant symbol
        If beforeDot Is Nothing OrElse Not beforeDot.Symbol.IsVariantOrObject() Then Return False
        'Ensure right operator is a legal List Boundary Member Name
        If Not IsWordMatch(rightOp.Symbol.Name, pragma.Arguments(0)) Then Return False
        'Make sure that the instance's name matches (optional)
        If beforeDot IsNot Me AndAlso
           Not IsWordMatch(beforeDot.Symbol.Name, pragma.Arguments(1)) Then Return False
        If checkEmptyReturnValues AndAlso Not pragma.GetBooleanArgument(2) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A node is a Variant when its own symbol is one, or when its type is carried up from its
    ''' operands as below.
    ''' </summary>
    Public Function IsVB6Variant() As Boolean
        If Symbol Is Nothing Then Return False
        If Not Symbol.IsVB6Variant() Then
            If Symbol.Kind = SymbolKind.UnaryOperator AndAlso Operands.Count = 1 Then
                ' A one-operand unary node takes the Variant status of its operand.
                Return Operands(0).IsVB6Variant()
            ElseIf Symbol Is DotSymbol Then
                ' Member access takes the Variant status of the accessed member, the right
                ' operand.
                Return Operands(1).IsVB6Variant()
            ElseIf Symbol.Kind = SymbolKind.BinaryOperator AndAlso Operands.Count = 2 AndAlso
                    Not IsAnyOf(Symbol.Name, "is", "typeof") Then
                ' A two-operand binary node other than Is or TypeOf counts as Variant when either
                ' side is one, falling through to the final return.
                If Not Operands(0).IsVB6Variant() AndAlso Not Operands(1).IsVB6Variant() Then Return False
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Parsing starts at token 0; invalidAsCompileTimeExpression receives the parser's flag after
    ''' parsing, so the caller learns whether the text is a valid compile-time expression.
    ''' </summary>
    Public Shared Function Parse(text As String, prjItem As VBProjectItem, Optional ByVal argKind As ArgumentKind = ArgumentKind.Scalar,
                                 Optional ByRef invalidAsCompileTimeExpression As Boolean = False) As VBArgument
        Dim tokens() As String = ParseHelpers.GetTokens(text, False)
        Dim parser As New ExpressionParser(prjItem)
        Dim where As Integer = 0
        Dim arg As VBArgument = parser.ParseArgument(tokens, where, argKind, 0)
        invalidAsCompileTimeExpression = parser.InvalidCompileTimeExpression
        Return arg
    End Function

    ''' <summary>
    ''' Compares by reference; without recursive, only this node's own symbol is checked, not its
    ''' operands.
    ''' </summary>
    Public Function ReferencesSymbol(symbol As VBSymbol, Optional recursive As Boolean = False) As Boolean
        If Me.Symbol Is symbol Then Return True
        If recursive Then
            For Each arg As VBArgument In Operands
                If arg.ReferencesSymbol(symbol, recursive) Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' True only for an array symbol referenced without indexes, e.g. arr passed as a whole rather
    ''' than arr(i).
    ''' </summary>
    Public Function SymbolIsArray() As Boolean
        Return Symbol IsNot Nothing AndAlso Symbol.IsArray() AndAlso Operands.Count = 0
    End Function
End Class
