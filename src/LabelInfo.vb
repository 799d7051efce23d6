''' <summary>
''' Works out the parameter list that a method generated for one GoSub target label would need.
''' CreateParameterList scans the label's statements from StatIndex and takes each parent local or
''' parameter that the label uses or that a called label already takes. It also records the label as
''' a caller in each target's _referencingLabels. New parameters flow back to the recorded callers
''' so they can pass them on. UpdateCanBeConvertedToMethod spreads a non-convertible flag between
''' callers and callees.
''' </summary>
Public Class LabelInfo
   Public IsGosubTarget As Boolean
   Public IsInsideErrorHandler As Boolean
   Public CanBeConvertedToMethod As Boolean = True
   Public IsReferencedFromMethodBody As Boolean
   Public MethodName As String = String.Empty
   Public StatIndex As Integer
   Public IsReferenced As Boolean
   Public CodeBlockLevel As Integer
   Private ReadOnly _name As String
   Private ReadOnly _procedure As VBProcedure
   ''' <summary>
   ''' Labels whose range contains a GoSub to this label, added while they build their own lists.
   ''' </summary>
   Private ReadOnly _referencingLabels As New List(Of LabelInfo)
   ''' <summary>
   ''' Stays Nothing until CreateParameterList runs, so the text getters return empty before then.
   ''' </summary>
   Private _symbols As VBSymbolCollection
   Private _updatingCanBeConvertedToMethod As Boolean

   Public Sub New(name As String, procedure As VBProcedure)
      Me._name = name
      Me._procedure = procedure
   End Sub

   ''' <summary>
   ''' Reuses a parameter with the same name, or clones paramSymbol without its passing modifiers,
   ''' then pushes it to callers that lack the name; a label that already holds it ends the
   ''' recursion, so GoSub cycles terminate.
   ''' </summary>
   Private Function CloneAddSymbol(paramSymbol As VBSymbol, Optional copyByVal As Boolean = False) As VBSymbol
      Dim symbol As VBSymbol = Me._symbols(paramSymbol.Name)
      If symbol IsNot Nothing Then Return symbol
      symbol = paramSymbol.Clone()
      symbol.Kind = SymbolKind.Parameter
      symbol.ClearModifiers(SymbolModifiers.ByVal Or SymbolModifiers.ByRef Or SymbolModifiers.Optional Or SymbolModifiers.ParamArray)
      If paramSymbol.IsArray() Then symbol.Value = Math.Max(paramSymbol.ArrayRank(), 1)
      If copyByVal AndAlso paramSymbol.TestModifiers(SymbolModifiers.ByVal) Then symbol.SetModifiers(SymbolModifiers.ByVal)
      Me._symbols.Add(symbol)
      For Each referencingLabel As LabelInfo In Me._referencingLabels
         If referencingLabel._symbols Is Nothing Then Continue For
         If referencingLabel._symbols.ContainsKey(symbol.Name) Then Continue For
         referencingLabel.CloneAddSymbol(symbol, copyByVal)
      Next
      Return symbol
   End Function

   ''' <summary>
   ''' With optimize set, the parameter becomes ByVal only if no statement from its first use to
   ''' endStatIndex assigns it and each called copy is ByVal; for example, x used at statement 5 and
   ''' assigned at 8 stays by reference, and the scan stops there.
   ''' </summary>
   Private Sub CreateParameter(paramSymbol As VBSymbol, statements As List(Of VBStatement), endStatIndex As Integer, optimize As Boolean)
      Dim newSymbol As VBSymbol = Nothing
      For i As Integer = Me.StatIndex To endStatIndex
         Dim statement As VBStatement = statements(i)
         If statement.Keyword = "gosub" Then
            Dim targetLabelName As String = statement.ArgumentText
            Dim targetLabelInfo As LabelInfo = Me._procedure.GetLabelInfo(targetLabelName)
            If Not targetLabelInfo._referencingLabels.Contains(Me) Then targetLabelInfo._referencingLabels.Add(Me)
            ' A target whose list is not built yet adds nothing here; its own CreateParameterList
            ' later pushes its parameters to this caller.
            If targetLabelInfo.StatIndex = 0 Then Continue For
            If targetLabelInfo._symbols Is Nothing Then Continue For
            Dim targetSymbol As VBSymbol = targetLabelInfo._symbols(paramSymbol.Name)
            If targetSymbol Is Nothing Then Continue For
            If newSymbol Is Nothing Then newSymbol = Me.CloneAddSymbol(paramSymbol)
            ' Passing on a by-reference copy rules out ByVal.
            If targetSymbol.TestModifiers(SymbolModifiers.ByVal) = False Then optimize = False
         End If
         If statement.HasArguments = False Then Continue For
         For Each argument As VBArgument In statement.Arguments
            If argument.FindSymbol(paramSymbol, True) < 0 Then Continue For
            newSymbol = Me.CloneAddSymbol(paramSymbol)
            If optimize = False Then Exit For
            For j As Integer = i To endStatIndex
               If paramSymbol.IsAssigned(Nothing, statements(j)) Then
                  optimize = False
                  Exit For
               End If
            Next
            Exit For
         Next
         ' Once the parameter exists and ByVal is ruled out, later statements cannot change the
         ' result.
         If (newSymbol IsNot Nothing) AndAlso (optimize = False) Then Exit For
      Next
      If (newSymbol IsNot Nothing) AndAlso (optimize) Then newSymbol.SetModifiers(SymbolModifiers.ByVal)
   End Sub

   ''' <summary>
   ''' Rebuilds the list, then copies each parameter, keeping ByVal, to callers that were built
   ''' earlier.
   ''' </summary>
   Public Sub CreateParameterList(statements As List(Of VBStatement), endStatIndex As Integer, parentSymbol As VBSymbol)
      Dim pragma As VBPragma = parentSymbol.Pragmas.Search("convertgosubs")
      Dim optimize As Boolean = ((pragma IsNot Nothing) AndAlso CBool(pragma.Arguments(1)))
      Me._symbols = New VBSymbolCollection()
      For Each symbol As VBSymbol In parentSymbol.Symbols
         If symbol.IsKindOf(SymbolKind.Parameter, SymbolKind.LocalVar) Then Me.CreateParameter(symbol, statements, endStatIndex, optimize)
      Next
      For Each referencingLabel As LabelInfo In Me._referencingLabels
         For Each symbol As VBSymbol In Me._symbols
            referencingLabel.CloneAddSymbol(symbol, copyByVal:=True)
         Next
      Next
   End Sub

   ''' <summary>
   ''' Comma-joined NetNames in list order, for example a, b.
   ''' </summary>
   Public Function GetArgumentsText(codegen As CodeGenerator) As String
      If Me._symbols Is Nothing Then Return String.Empty
      Dim text As String = String.Empty
      Dim separator As String = String.Empty
      For Each paramSymbol As VBSymbol In Me._symbols
         text &= separator & paramSymbol.NetName
         separator = ", "
      Next
      Return text
   End Function

   Public Function GetParametersText(codegen As CodeGenerator) As String
      If Me._symbols Is Nothing Then Return String.Empty
      Return codegen.ConvertSymbolList(Me._symbols, String.Empty)
   End Function

   ''' <summary>
   ''' A caller that cannot convert, or that is already mid-update through a GoSub cycle, makes this
   ''' label false; a false label then clears and re-updates each still-convertible label it calls
   ''' and each label that calls it.
   ''' </summary>
   Public Function UpdateCanBeConvertedToMethod() As Boolean
      If Me._updatingCanBeConvertedToMethod Then Return False
      Me._updatingCanBeConvertedToMethod = True
      If Me.CanBeConvertedToMethod Then
         For Each referencingLabel As LabelInfo In Me._referencingLabels
            If referencingLabel Is Me Then Continue For
            If referencingLabel.UpdateCanBeConvertedToMethod() = False Then
               Me.CanBeConvertedToMethod = False
               Exit For
            End If
         Next
      End If
      If Me.CanBeConvertedToMethod = False Then
         For Each labelInfo As LabelInfo In Me._procedure.LabelInfos
            If labelInfo Is Me Then Continue For
            If ((labelInfo.CanBeConvertedToMethod) AndAlso (labelInfo._referencingLabels.Contains(Me))) OrElse (Me._referencingLabels.Contains(labelInfo)) Then
               labelInfo.CanBeConvertedToMethod = False
               labelInfo.UpdateCanBeConvertedToMethod()
            End If
         Next
      End If
      Me._updatingCanBeConvertedToMethod = False
      Return Me.CanBeConvertedToMethod
   End Function

   Public ReadOnly Property Name As String
      Get
         Return Me._name
      End Get
   End Property
End Class
