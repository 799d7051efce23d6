Option Explicit On
Option Infer On
Option Strict On

Imports System.Text.RegularExpressions
Imports VBLibrary

Partial Public Class CodeGenerator

    Private Function FindConstantAssignmentCore(statIndex As Integer, symbol As VBSymbol, excludeTheStatement As Boolean) As String
        Dim mergeRes As ThreeValueMode =
            symbol.GetEnumPragma(Of ThreeValueMode)("mergeinitialization", ThreeValueMode.Yes)
        If mergeRes = ThreeValueMode.No OrElse symbol.IsArray() Then
            Return String.Empty
        End If

        ' Matches the name as a whole word, ignoring case like VB identifiers; the name goes into
        ' the pattern without escaping.
        Dim rx As Regex = New Regex("\b" & symbol.Name & "\b", RegexOptions.IgnoreCase)
        Dim invalidateSymbols As VBSymbolCollection = New VBSymbolCollection()
        Dim initializedArrays As VBSymbolCollection = New VBSymbolCollection()
        Dim couldHaveEffectNotMoved As Boolean = False
        Dim couldHaveEffectMovedToInitialize As Boolean = False

        For index As Integer = statIndex To _projectItem.Statements.Count - 1
            Dim stat As VBStatement = _projectItem.Statements(index)
            If stat.IsRemarkOrEmpty(True) Then Continue For

            Select Case stat.Keyword
                ' Flow control, error handling and file statements end the search, because past
                ' them the assignment might not run exactly once and first.
                Case "if", "if§", "select case", "do", "do while", "do until", "while",
                    "for", "for each", "label§", "goto", "gosub", "on goto", "on gosub", "on error",
                    "with", "end if", "end select", "loop", "next", "wend", "end with", "return",
                    "open", "close", "end sub", "end function", "end property",
                    "exit sub", "exit function", "exit property", "try", "catch"
                    Return String.Empty
                Case "input", "line input", "get" 'parse?
                    Return String.Empty
                Case "load"
                    'may raise events, UserControl_Initialize etc.
                    Return String.Empty
                Case "redim", "redim preserve"
                    For Each arg As VBArgument In stat.Arguments
                        Dim redimedSymbol As VBSymbol = arg.Operands(0).Symbol
                        If Not redimedSymbol.IsArray() Then
                            Return String.Empty
                        End If
                        initializedArrays.AddIfMissing(redimedSymbol)
                    Next
                Case "dim", "static"
                    ' Walks the Dim backward and stops at symbol, so only names declared after it
                    ' in the same statement are invalidated; if symbol is not in this Dim, all of
                    ' its names are.
                    For i As Integer = stat.Symbols.Count - 1 To 0 Step -1
                        Dim doneSymbol As VBSymbol = stat.Symbols(i)
                        If doneSymbol Is symbol Then
                            Exit For
                        Else
                            invalidateSymbols.Add(doneSymbol)
                        End If
                    Next
                    Continue For
                Case "const", "const§" 'symbols are considered to be already invalidated
                    invalidateSymbols.AddRange(stat.Symbols)
                    Continue For
                Case "let", "let§", "set", "lset", "rset"
                    Dim assignSymb As VBSymbol = stat.Arguments(0).Symbol
                    If assignSymb Is symbol Then
                        If IsAnyOf(stat.Keyword, "lset", "rset") Then
                            Return String.Empty
                        End If
                        'do not move when used in the same statement
                        'for scalars, if we used arguments(0).getAllSymbols we would find that, but not for arrays
                        If rx.Matches(stat.CodeText).Count > 1 Then
                            Return String.Empty
                        End If

                        Dim argKind As ArgumentKind = If(stat.Keyword = "set", ArgumentKind.Object, ArgumentKind.Scalar)
                        Dim text As String = ConvertAssignment(stat, argKind, "§1")
                        If UsesSetDefaultMember(text) Then
                            'for object properties and array indexing, do not move the definition
                            'if no default member is used, will have to explicitly make an assignment Set x.blah = y
                            'which cannot be done when declaring the field outside the method 
                            Return String.Empty
                        End If

                        ' Pending temporary-variable assignments are cleared here before giving
                        ' up, so this return also discards them.
                        If _projectItem.TemporaryVariablePreAssignments.Length > 0 OrElse
                        _projectItem.TemporaryVariablePostAssignments.Length > 0 Then
                            'cannot move the assignment beyond this, because the temporary variable could
                            'be declared
                            _projectItem.TemporaryVariablePreAssignments = String.Empty
                            _projectItem.TemporaryVariablePostAssignments = String.Empty
                            Return String.Empty
                        End If

                        Dim parts As VBSymbolCollection = stat.Arguments(1).GetAllSymbols(Nothing)
                        For Each part As VBSymbol In parts
                            ' A right-side symbol declared or assigned between the declaration and
                            ' here would not yet hold that value at the new position.
                            If invalidateSymbols.Contains(part) OrElse initializedArrays.Contains(part) Then
                                'used on the right side and further declarations can interfere
                                'array initializations can change anything, like arrays of objects
                                Return String.Empty
                            End If
                        Next

                        'active merging of inits, would be asked that by the user ("force")
                        If mergeRes <> ThreeValueMode.Force Then
                            For Each part As VBSymbol In parts
                                If part.Kind = SymbolKind.ClassVar Then
                                    If couldHaveEffectMovedToInitialize Then
                                        'ambiguous symbol, may be local or class...
                                        Return String.Empty
                                    End If
                                End If
                                If part.IsMethodOrProperty() AndAlso Not IsMovableVBAMethod(part) Then
                                    If couldHaveEffectNotMoved Or couldHaveEffectMovedToInitialize Then
                                        'may change something
                                        Return String.Empty
                                    End If
                                End If
                            Next
                        End If

                        ' Marking the statement stops it from also being printed at its original
                        ' place, so the assignment is not run twice.
                        If excludeTheStatement Then
                            'excluded from printing at the initial position
                            stat.Keyword = "excluded§"
                        End If
                        Return text
                    Else
                        initializedArrays.AddIfMissing(assignSymb)
                    End If
            End Select

            'field declarations cannot contain in initializations method calls - specifically 
            'object creation initializations "as new ...", "with new ..."
            'so no method calls can be moved outside methods
            'so no need to check that here

            'order of checks is important
            If rx.IsMatch(stat.CodeText) Then Exit For
            If stat.HasArguments Then
                For Each arg As VBArgument In stat.Arguments
                    AnalyzeArgument(arg, initializedArrays, couldHaveEffectNotMoved, couldHaveEffectMovedToInitialize)
                Next
            End If
        Next
        Return String.Empty
    End Function

    Private Sub FixedParamArrayAliasMethods(methodSymb As VBSymbol, ByRef outputText As String)
        ' Match method signature, include return type if any
        Dim methMatch As Match = Regex.Match(outputText, "\bParamArray \w+\(\) As .+?\)(?<rettype>\s+As\s+\S+)?")
        If methMatch.Success = False Then
            ' may be if all paramarray arguments are Objects or Variants, and therefore all declared with As Type
            Return
        End If
        ' we need to limit the number of optional parameters, see https://msdn.microsoft.com/en-us/library/wx4d87s2.aspx
        Dim fixCount As Integer = Math.Min(methodSymb.GetFixParamArrayPragma(), 20)
        If fixCount = 0 Then
            Return
        End If
        Dim [paramArray] As VBSymbol = methodSymb.LastParameter
        If Not [paramArray].IsAssigned() Then
            Return
        End If
        Dim newSignature As String = String.Empty 'x As Object Optional...
        Dim paramList As String = String.Empty 'x, y, z...
        ' For a ParamArray named args with fixCount 3, this builds "Optional ByRef args0 As Object
        ' = Nothing, ..." and the list "args0, args1, args2".
        For i As Integer = 0 To fixCount - 1
            Dim paramName As String = [paramArray].Name + i.ToString()
            If i > 0 Then
                newSignature += ", "
                paramList += ", "
            End If
            newSignature += FormatCode("Optional ByRef §0 As Object = Nothing", paramName)
            paramList += paramName
        Next
        ' Keeps the signature up to the ParamArray, closes it after the new parameters, and keeps
        ' any return type.
        newSignature = FormatCode("§0§1)§2", outputText.Substring(0, methMatch.Index), newSignature,
            methMatch.Groups("rettype").Value)
        Dim dimStat As String = FormatCode("Dim §0() As Object = GetParamArray6(§1)", [paramArray].Name, paramList)
        ' This call goes in Finally, so it also runs when the wrapped call throws.
        Dim assignStat As String = FormatCode("SetParamArray6(§0, §1) ", [paramArray].Name, paramList)
        Dim methCall As String = String.Empty
        For i As Integer = 0 To methodSymb.ParametersCount - 1
            If i > 0 Then methCall &= ", "
            methCall &= methodSymb.Parameters(i).NetName
        Next
        methCall = FormatCode("§0(§1)", methodSymb.NetName, methCall)
        If methodSymb.Kind <> SymbolKind.Sub Then
            methCall = "Return " & methCall
        End If
        Dim warningMsg As String = VBWarning.GetRemarkText(Nothing, VB6WarningID.HasFixedArgs, 0, methodSymb.Name)
        Dim newBody As String = FormatCode("§0§n§t§1§n§tTry§n§t§t§2§n§tFinally§n§t§t§3§n§tEnd Try§nEnd §4§n§n",
                                           newSignature, dimStat, methCall, assignStat, methodSymb.Kind)
        ' The wrapper and its warning go before the original method, which stays unchanged.
        outputText = warningMsg & newBody & outputText
    End Sub

    ''' <summary>
    ''' Replaces Variant parameter types with Object in event handlers, only when the handled
    ''' control's type comes from an assembly whose name is the Variant namespace, optionally
    ''' followed by Ocx or Adodb.
    ''' </summary>
    Private Function FixEventSignature(text As String) As String
        If text.Contains(" Handles ") Then
            If text.Contains(Types.VB6Variant.Name) Then
                Dim handlesMatch As Match = Regex.Match(text, "\bHandles\s+(?<ctrl>\w+)\.(?<event>\w+)")
                If handlesMatch.Success Then
                    Dim handlerSymb As VBSymbol = _projectItem.FindSymbol(handlesMatch.Groups("ctrl").Value, Nothing, False, Nothing, "")
                    If handlerSymb IsNot Nothing AndAlso handlerSymb.TypeSymbol IsNot Nothing Then
                        ' TypeSymbol can hold a namespace and not a Type; then the cast gives
                        ' Nothing and the text is returned unchanged.
                        Dim notANamespace As Type = TryCast(handlerSymb.TypeSymbol.Value, Type)
                        If notANamespace IsNot Nothing Then 'can be object, can be namespace
                            If Not Regex.IsMatch(notANamespace.Assembly.FullName,
                                "^" & Types.VB6Variant.Namespace & "(Ocx|Adodb)?,", RegexOptions.IgnoreCase) Then
                                'not an objectModel symbol
                                Return text
                            End If
                            text = Regex.Replace(text, "\s+As\s+(" & Types.VB6Variant.Namespace & "\.)?" &
                                Types.VB6Variant.Name & "\b", " As Object", RegexOptions.IgnoreCase)
                        End If
                    End If
                End If
            End If
        End If
        Return text
    End Function

    Private Sub FixMethodCall(statement As VBStatement, ByRef outputText As String)
        Dim methodSymb As VBSymbol = statement.Arguments(0).Symbol
        If methodSymb.Kind = SymbolKind.Sub AndAlso methodSymb.Name = "Main" Then
            ' Anchored at the start, so only a leading Main( call, with or without Call, is
            ' qualified with the parent's name.
            outputText = Regex.Replace(outputText, "^(?<pre>\s*(Call\s+)?)Main\(",
                "${pre}" & methodSymb.Parent.NetName & ".Main(", RegexOptions.IgnoreCase)
        End If
    End Sub

End Class
