Option Explicit On

Imports System.Text
Imports System.Text.RegularExpressions
Imports VBLibrary
Imports System.Runtime.InteropServices

Partial Public Class CodeGenerator
#Region "Fields"
  ' ReSharper disable InconsistentNaming
  ' ReSharper restore InconsistentNaming
#End Region

#Region "Methods"
  ''' <summary>This method processes a pragma and returns the code that replaces it, or Nothing.
  ''' Pragmas that are not valid are returned unchanged, unless they are disabled.</summary>
  Private Function ProcessPragma(code As String, context As VBSymbol) As String
    Dim pragma As VBPragma = _projectItem.ParsePragma(code, context, True)


    If Not pragma Is Nothing AndAlso pragma.IsValid Then
      If pragma.CanOnlyAppearInPragmasFile() Then
        _solution.LogException(ParserMessageCategory.PragmaError, My.Resources.PragmaMustBeInPragmasFile, code)
        Return Nothing
      End If

      Select Case pragma.Name
        Case "addreference",
             "addprojectreference",
             "addsourcefile", "adddatafile",
             "adddisposabletype"
          _project.ProcessPragma(pragma, True, Nothing)
        Case "insertstatement"
          Dim newCode As String
          newCode = TranslateHelpers.Unquote(pragma.Text)
          ' Inserted text that belongs before the class header is dropped here.
          If TranslateHelpers.IsBeforeClassHeaderCode(newCode) Then
            Return Nothing
          End If
          Return newCode
        Case "replacestatement"
          ' The replacement is written into the builder at once. The flag then makes the generator
          ' skip the next statement it would translate.
          EmitCode(TranslateHelpers.Unquote(pragma.Text) & vbNewLine)
          _ignoreNextStatement = True
          ' The unquoted text is kept only when it contains a whole-word Sub or Function keyword,
          ' matched without regard to case.
          If Regex.IsMatch(pragma.Text, "\b(Sub|Function)\b", RegexOptions.IgnoreCase) Then
            _lastReplaceStatementText = TranslateHelpers.Unquote(pragma.Text)
          End If
        Case "note"
          Return CStr(TranslateHelpers.GetRemarkPrefix()) & " NOTA DE CONVERSAO: " & TranslateHelpers.Unquote(pragma.Text)
        Case "postinclude"
          Return ParseHelpers.ProcessFileWithIncludePragmas(pragma.Arguments(0), "postinclude", _project.FilePath)
        Case "outputmode"
          ' Both arguments must be present. CInt fails if the second argument is not numeric.
          _outputMode = ParseEnum(Of MigrationMode)(pragma.Arguments(0))
          _outputModeScope = CInt(pragma.Arguments(1))
      End Select
      Return Nothing
    Else
      If pragma IsNot Nothing AndAlso pragma.IsDisabled Then Return Nothing
      _solution.LogWarning(ParserMessageCategory.PragmaError, My.Resources.PragmaUnknownOrInvalid, code)
      Return code
    End If
  End Function

  Private Function PropertyIsSerialized(propData As VBPropertyData, ByRef defaultValue As String, Optional getPlaceholder As Boolean = False) As Boolean
    defaultValue = String.Empty
    Dim pragma As VBPragma = propData.Symbol.SearchPragma("designtimeserialization")
    If pragma IsNot Nothing AndAlso CBool(pragma.Arguments(0)) Then
      'verify that the pragma was defined in the ctl file, looking for a defaultValue=...
      Dim surrogatePragma As VBPragma = _projectItem.Symbol.SearchPragma("designtimeserialization")
      If pragma IsNot surrogatePragma Then
        defaultValue = pragma.Arguments(1)
        If defaultValue.Length > 0 Then Return True
      End If

      Dim propName As String = propData.Symbol.Name

      'check if the property was translated: if so, use the new name
      Dim s As String
      Dim m As Match
      s = _projectItem.Symbol.GetTextPragma("translateproperties", String.Empty)
      If s.Length > 0 Then
        ' Maps old names to new ones. For example, with s = "Caption2=Caption" and propName
        ' "Caption", the match sets propName to "Caption2".
        m = Regex.Match(s, "\b(?<newname>\w+)=" & propName & "\b", RegexOptions.IgnoreCase)
        If m.Success Then _
            propName = m.Groups("newname").Value
      End If

      m = Regex.Match(_projectItem.SourceCode, "Sub\s+(UserControl|UserDocument)_WriteProperties\((ByVal|ByRef)?\s*(?<var>\w+)\s+As\s+PropertyBag\)", RegexOptions.IgnoreCase)
      ' Without a WriteProperties handler, the property counts as serialized with no default.
      If Not m.Success Then Return True
      Dim propBag As String = m.Groups("var").Value
      ' Finds the call written as Call Bag.WriteProperty("Caption", m_Caption, "Label1") inside
      ' the handler. The optional third argument, "Label1" here, is captured as the default.
      m = Regex.Match(_projectItem.SourceCode, "Sub\s+(UserControl|UserDocument)_WriteProperties.+?\n[ \t]*Call\s+" & propBag & "\.WriteProperty\(""" & propName & """,\s*.+?(,\s*(?<default>[^)]+?))?\).+?\bEnd Sub\b", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      If Not m.Success Then
        'try alternative coding
        m = Regex.Match(_projectItem.SourceCode, "Sub\s+(UserControl|UserDocument)_WriteProperties.+?\n[ \t]*" & propBag & "\.WriteProperty\s+""" & propName & """,\s*[^, ]+(,\s*(?<default>\S+))?.+?\bEnd Sub\b", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      End If

      ' The handler exists but never writes this property, so it is not serialized.
      If Not m.Success Then Return False

      Dim defaultText As String = m.Groups("default").Value
      If defaultText.Length = 0 Then Return True

      ' With a placeholder request, a default is returned only for scalar VB6 types and enums. An
      ' enum member name is replaced by its full .NET name when it resolves. For other types
      ' defaultValue stays empty, though the result is still True.
      If getPlaceholder Then
        Dim found As Boolean = ParseHelpers.IsScalarVB6Type(propData.Symbol.TypeName)
        If Not found Then
          Dim typeSymbol As VBSymbol = _projectItem.FindTypeSymbol(propData.Symbol.TypeName, Nothing)
          If typeSymbol IsNot Nothing AndAlso typeSymbol.Kind = SymbolKind.Enum Then
            found = True
            Dim wrt As VBSymbol = _projectItem.FindSymbol(defaultText, typeSymbol, False, Nothing, "")
            If wrt IsNot Nothing Then _
                defaultText = wrt.FullNetName
          End If
        End If
        If found Then
          defaultValue = defaultText
        End If
      Else
        defaultValue = defaultText
      End If
    End If

    Return True
  End Function

  Private Sub RefactorAssignment(ByRef outputText As String, statement As VBStatement)
    Dim match As Match

    ' The first pattern accepts any of the operators, provided the operand contains no further
    ' operator. The fallback pattern accepts only + and & with any operand, so s = s & a & b
    ' becomes s &= a & b.
    match = Regex.Match(outputText, "^(?<elem>[^ \t=]+)\s*=\s*\k<elem>\s*(?<op>[\-\+\*\/\\\&])\s*(?<operand>[^\-\+\*\/\\&]+)$")
    If Not match.Success Then
      match = Regex.Match(outputText, "^(?<elem>[^ \t=]+)\s*=\s*\k<elem>\s*(?<op>[\+\&])\s*(?<operand>.*)$")
    End If
    If match.Success Then
      Dim elem As String = match.Groups("elem").Value.Trim
      Dim op As String = match.Groups("op").Value
      Dim operand As String = match.Groups("operand").Value.Trim
      ' For example, Total = Total + 1 becomes Total += 1.
      outputText = OutputCode.FormatCode("§0 §1= §2", elem, op, operand)
      If elem.EndsWith(".Text", StringComparison.Ordinal) AndAlso IsAnyOfChar(op, "&"c, "+"c) Then
        Dim varElem As VBSymbol
        ' Takes the symbol of the rightmost operand on the left side, and the second operand on
        ' the right side, which is the one following the repeated element.
        Dim leftmostOperand As VBArgument = statement.Arguments(0).Operands(0)
        Dim wrt As VBArgument = Nothing
        varElem = leftmostOperand.GetRightmostOperand(wrt).Symbol

        Dim varRight As VBArgument = statement.Arguments(1).Operands(1)
        Dim varRightSymbol As VBSymbol
        wrt = Nothing
        varRightSymbol = varRight.GetRightmostOperand(wrt).Symbol

        If IsAnyOf(varElem.TypeName, "VB.TextBox", "MSMask.MaskEdBox", _
                   "RichTextLib.RichTextBox", "MSWLess.WLText") AndAlso ( _
           op = "&" OrElse
           IsAnyOf(varRightSymbol.TypeName, "String") OrElse
           IsAnyOf(varRightSymbol.EvalAssumedTypeSymbol(_projectItem).FullName, "String")) Then
          ' For example, Text1.Text = Text1.Text & s becomes Text1.Text &= s and then
          ' Text1.AppendText(s). The Remove call strips "Text" and keeps the dot.
          outputText = OutputCode.FormatCode("§0AppendText(§1)", elem.Remove(elem.Length - 4), operand)
        End If
      End If
    End If
  End Sub

  Private Sub RegisterGeneratedLabel(returnLabel As String)
    Dim returnValue As MigrationMode = MigrationMode.On
    If _outputMode = MigrationMode.Off OrElse _currentBlockRemoveMode = MigrationMode.On Then
      returnValue = MigrationMode.Off
    ElseIf _outputMode = MigrationMode.Remarks OrElse _currentBlockRemoveMode = MigrationMode.Remarks Then
      returnValue = MigrationMode.Remarks
    ElseIf _startOfUnreachableCode OrElse _insideUnreachableCode Then
      Select Case _projectItem.PeekSymbol().GetEnumPragma("removeunreachablecode", MigrationMode.Off)
        Case MigrationMode.On
          returnValue = MigrationMode.Off
        Case MigrationMode.Remarks
          returnValue = MigrationMode.Remarks
        Case Else
          'do nothing
      End Select
    End If
    _generatedLabels.Add(returnLabel, returnValue)
  End Sub

  ''' <summary>Changes the StringBuilder used to produce new code</summary>
  ''' <param name="sbCode">New StringBuilder, to receive generated code</param>
  ''' <param name="indentLevel">Indentation value for the new code: when specified, it represents
  ''' the indentation of the statement using the new StringBuilder, relative to the current
  ''' statement indentation. Defaults to -1, meaning that the relative indentation value must not
  ''' be changed</param>
  Private Sub SetCodeBuilder(sbCode As StringBuilder, Optional indentLevel As Integer = -1)
    _codeBuilder = sbCode
    ' Any negative value leaves the current indentation level untouched, not only -1.
    If indentLevel >= 0 Then _
        _codeIndentLevel = indentLevel
  End Sub

  Public Sub SetPendingIconWarning()
    _pendingIconWarning = True
  End Sub

  ''' <summary>
  ''' Returns the prefix used to qualify a name. An imported namespace gives an empty string, and
  ''' any other gives the namespace with a single trailing dot, so "System.IO." and "System.IO" both
  ''' give "System.IO.".
  ''' </summary>
  Private Function SimplifyNamespace(namespac As String) As String
    If namespac.EndsWithChar("."c) Then _
        namespac = namespac.Remove(namespac.Length - 1)
    If _projectItem.ImportedNamespaces.ContainsKey(namespac) Then
      Return String.Empty
    Else
      Return namespac & "."
    End If
  End Function

#End Region

#Region "Properties"
  Public ReadOnly Property Project As VBProject
    Get
      Return _project
    End Get
  End Property

  ''' <summary>Gets the ProjectItem object</summary>
  Public ReadOnly Property ProjectItem As VBProjectItem
    Get
      Return _projectItem
    End Get
  End Property

  ''' <summary>Gets a list of the object names that need a ".Default" after them,
  ''' because of a Set missing (in this class only)</summary>
  Public ReadOnly Property NeedGetDefaultMember As List(Of String)
    Get
      ' The live list is returned, so callers that add names change the generator's own list.
      Return _needGetDefaultMember
    End Get
  End Property
#End Region
End Class


Friend NotInheritable Class Consts
  Public Const EmptyString As String = ""
End Class


''' <summary>
''' Every field is assigned once in the constructor and is read-only afterwards.
''' </summary>
Public Class ControlSupportInfo
#Region "Fields"
  Public ReadOnly ChildComponents As IEnumerable(Of VBComponent)
  Public ReadOnly Component As VBComponent
  Public ReadOnly CompRef As String
  Public ReadOnly FileBytes As Byte()
  Public ReadOnly Pragmas As VBPragmaCollection
  Public ReadOnly Resources As ResourceDictionary
  Public ReadOnly RootComponent As VBComponent
#End Region

#Region "Constructors"

  Public Sub New(ByVal comp As VBComponent, ByVal rootComponent As VBComponent, ByVal compRef As String,
                 ByVal fileBytes As Byte(), ByVal resources As ResourceDictionary, pragmas As VBPragmaCollection,
                 Optional ByVal childComponents As IEnumerable(Of VBComponent) = Nothing)
    Me.Component = comp
    Me.RootComponent = rootComponent
    Me.CompRef = compRef
    Me.FileBytes = fileBytes
    Me.Resources = resources
    Me.Pragmas = pragmas
    Me.ChildComponents = childComponents
  End Sub

#End Region

#Region "Methods"

  ''' <summary>
  ''' FindComponent iterates ChildComponents, so it needs a collection that is not Nothing. It
  ''' returns the first child with a matching name and exact index, or Nothing.
  ''' </summary>
  Public Function FindComponent(name As String, index As Integer) As VBComponent
    For Each compTarget As VBComponent In ChildComponents
      If EqualStrings(compTarget.Name, name) AndAlso compTarget.Index = index Then Return compTarget
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' A negative Index marks a component that is not in an array, which gives Nothing. Otherwise the
  ''' lowest-indexed sibling below the current index is returned, or the component itself. For
  ''' example, with Index 3 and children at indexes 1 and 2, the child at index 1 is returned.
  ''' </summary>
  Public Function FindFirstArrayComponent() As VBComponent
    Dim iCurrent As Integer
    iCurrent = Component.Index
    If iCurrent < 0 Then
      Return Nothing
    End If
    For iCrt As Integer = 0 To iCurrent - 1
      Dim compCrt As VBComponent = FindComponent(Component.Name, iCrt)
      If compCrt IsNot Nothing Then Return compCrt
    Next
    Return Component
  End Function
#End Region
End Class
