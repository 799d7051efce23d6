' Renames symbols using naming rules read from XML, where each child of the root describes a
' symbol kind, an optional type and an optional project-item regex, and holds ordered
' pattern/replace rules. Load and Parse build an engine from a file, an element or text, and
' return Nothing if reading or building fails. RenameSymbol maps a symbol's kind to a rule kind
' name and passes it to RenameSymbolByKind. That method runs the matching entries' rules in
' document order, each rewriting the previous result, until a rule marked final returns.
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Public Class RenameEngine

    Private Class XRule
        Public Property ChangeCase As XChangeCase
        Public Property IsFinal As Boolean
        Public Property Options As RegexOptions
        Public Property Pattern As String
        Public Property Replace As String
    End Class

    Private Class XSymbol
        Public Property Kind As String
        Public Property ProjectItem As String
        Public Property Rules As New List(Of XRule)
        Public Property Type As String
    End Class

    Private Enum XChangeCase
        None
        Upper
        Lower
        Pascal
        Camel
    End Enum

    Private ReadOnly _symbols As New List(Of XSymbol)

    ''' <summary>
    ''' The kind, pattern and replace attributes are read without a null check, so an element
    ''' missing one throws; the Load and Parse wrappers turn that into a Nothing result. Matching is
    ''' case-insensitive unless ignoreCase is exactly "false", and a rule is final only when isFinal
    ''' is exactly "true".
    ''' </summary>
    Private Sub New(namingRules As XElement)
        For Each symbolElement As XElement In namingRules.Elements()
            Dim symbol As New XSymbol With {
                .Kind = symbolElement.Attribute("kind").Value,
                .Type = symbolElement.Attribute("type")?.Value,
                .ProjectItem = symbolElement.Attribute("projectItem")?.Value
            }
            For Each ruleElement As XElement In symbolElement.Elements()
                Dim rule As New XRule With {
                    .Pattern = ruleElement.Attribute("pattern").Value,
                    .Replace = ruleElement.Attribute("replace").Value,
                    .Options = If(ruleElement.Attribute("ignoreCase")?.Value = "false", RegexOptions.None, RegexOptions.IgnoreCase),
                    .IsFinal = (ruleElement.Attribute("isFinal")?.Value = "true")
                }
                Dim enumCase As XChangeCase
                ' A missing or unrecognised changeCase value fails TryParse and leaves the rule at
                ' None.
                If [Enum].TryParse(ruleElement.Attribute("changeCase")?.Value, enumCase) Then
                    rule.ChangeCase = enumCase
                End If
                symbol.Rules.Add(rule)
            Next
            _symbols.Add(symbol)
        Next
    End Sub

    ''' <summary>
    ''' Nothing means the name has not been computed yet; after the first call it holds
    ''' "Parent.Name" of the symbol's project item, or an empty string if there is no item or
    ''' parent, so later candidates reuse it.
    ''' </summary>
    Private Sub EnsureProjectItemName(symbol As VBSymbol, ByRef ownerPrjItemName As String)
        If ownerPrjItemName Is Nothing Then
            ownerPrjItemName = String.Empty
            Dim itemType As VBSymbol = symbol.GetProjectItemSymbol()
            If itemType IsNot Nothing AndAlso itemType.Parent IsNot Nothing Then
                ownerPrjItemName = itemType.Parent.Name + "." + itemType.Name
            End If
        End If
    End Sub

    Public Shared Function GetFileName(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then
            ' With no name given, the rules file is expected next to the running assembly.
            fileName = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "RenameRules.xml")
        End If
        Return fileName
    End Function

    Public Shared Function Load(fileName As String) As RenameEngine
        Try
            Dim xElem As XElement = XElement.Load(fileName)
            Return New RenameEngine(xElem)
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function Load(namingRules As XElement) As RenameEngine
        Try
            Return New RenameEngine(namingRules)
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function Parse(text As String) As RenameEngine
        Try
            Dim xElem As XElement = XElement.Parse(text)
            Return New RenameEngine(xElem)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies only the Event entries to the method symbol's name.
    ''' </summary>
    Public Function RenameEvent(typeSymb As VBSymbol, methodSymb As VBSymbol, rightName As String) As String
        Return RenameSymbolByKind(methodSymb, rightName, "Event")
    End Function

    Public Function RenameSymbol(symbol As VBSymbol, netName As String) As String
        Dim symbolKindName As String = symbol.Kind.ToString()
        Dim symbolKind As SymbolKind = symbol.Kind
        ' A function's return variable is renamed with the Method rules so it keeps the same name
        ' as its function.
        If symbolKind = SymbolKind.LocalVar AndAlso symbol.TestModifiers(SymbolModifiers.ReturnVariable) Then
            symbolKind = SymbolKind.Function
        End If
        Select Case symbolKind
            Case SymbolKind.Enum, SymbolKind.Type, SymbolKind.Class,
                 SymbolKind.[Module], SymbolKind.Form, SymbolKind.UserControl, SymbolKind.Label
                Return RenameSymbolByKind(symbol, netName, symbolKindName)
            Case SymbolKind.DataEnvironment, SymbolKind.PropertyPage, SymbolKind.UserDocument,
                 SymbolKind.PropertyGet, SymbolKind.PropertyLet, SymbolKind.PropertySet,
                 SymbolKind.TypeItem, SymbolKind.Literal, SymbolKind.Implements
                ' These kinds keep the incoming name unchanged.
                Return netName
            Case SymbolKind.Function, SymbolKind.Sub
                Return RenameSymbolByKind(symbol, netName, "Method")
            Case SymbolKind.Event, SymbolKind.EnumItem, SymbolKind.Property
                Return RenameSymbolByKind(symbol, netName, symbolKindName)
            Case SymbolKind.ClassVar
                Return RenameSymbolByKind(symbol, netName, "Field")
            Case SymbolKind.LocalVar, SymbolKind.Parameter
                ' Variables and constants first use entries whose type equals the symbol's
                ' TypeName, then fall back to untyped entries.
                Return RenameSymbolByKind(symbol, netName, "Variable", symbol.TypeName, True)
            Case SymbolKind.Const
                Return RenameSymbolByKind(symbol, netName, "Constant", symbol.TypeName, True)
            Case SymbolKind.Component
                ' Components use only typed entries, with no untyped fallback.
                Return RenameSymbolByKind(symbol, netName, symbolKindName, symbol.TypeName, False)
            Case Else
                Return netName
        End Select
    End Function

    Private Function RenameSymbolByKind(symbol As VBSymbol, netName As String, symbolKind As String,
                                        Optional symbolType As String = Nothing, Optional tryNullType As Boolean = False) As String
        Dim ownerPrjItemName As String = Nothing
        Dim candidates As IEnumerable(Of XSymbol)
        ' Without a type only entries lacking a type attribute qualify; otherwise the type must
        ' match exactly, case-sensitively.
        If String.IsNullOrEmpty(symbolType) Then
            candidates = _symbols.Where(Function(s) s.Kind = symbolKind AndAlso String.IsNullOrEmpty(s.Type)).[Select](Function(s) s)
        Else
            candidates = _symbols.Where(Function(s) s.Kind = symbolKind AndAlso s.Type = symbolType).[Select](Function(s) s)
        End If
        For Each candidate As XSymbol In candidates
            Dim projectItem As String = candidate.ProjectItem
            If Not String.IsNullOrEmpty(projectItem) Then
                EnsureProjectItemName(symbol, ownerPrjItemName)
                ' The project-item attribute is a regex matched case-insensitively against
                ' "Parent.Name"; a non-matching entry is skipped entirely.
                If Not Regex.IsMatch(ownerPrjItemName, projectItem, RegexOptions.IgnoreCase) Then
                    Continue For
                End If
            End If
            For Each rule As XRule In candidate.Rules
                If Regex.IsMatch(netName, rule.Pattern, rule.Options) Then
                    ' Regex.Replace rewrites every match, and the next rule sees the rewritten
                    ' name rather than the original.
                    netName = Regex.Replace(netName, rule.Pattern, rule.Replace, rule.Options)
                    Select Case rule.ChangeCase
                        Case XChangeCase.Upper : netName = netName.ToUpper()
                        Case XChangeCase.Lower : netName = netName.ToLower()
                        ' Pascal and Camel change only the first character, e.g. "myName" with
                        ' Pascal becomes "MyName".
                        Case XChangeCase.Pascal : netName = Char.ToUpper(netName(0)) + netName.Substring(1)
                        Case XChangeCase.Camel : netName = Char.ToLower(netName(0)) + netName.Substring(1)
                    End Select
                    ' A final rule ends the whole rename, skipping remaining rules, remaining
                    ' entries and the untyped fallback.
                    If rule.IsFinal Then Return netName
                End If
            Next
        Next
        ' The fallback pass selects only the untyped entries of this kind. It starts from
        ' the name already produced by the typed pass.
        If tryNullType Then
            ' The recursive call passes no type and leaves tryNullType False, so it recurses only
            ' one level; if symbolType was already empty, the untyped entries run a second time on
            ' the renamed result.
            netName = RenameSymbolByKind(symbol, netName, symbolKind)
        End If
        Return netName
    End Function

End Class
