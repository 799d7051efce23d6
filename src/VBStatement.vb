Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports VBLibrary

<DebuggerDisplay("[{Keyword,nq}] {Text}")>
Public Class VBStatement

    ''' <summary>
    ''' Lowercase keywords, including two-word forms. Parse uses them to join a first word with the
    ''' next token, and to decide that an unknown first word is an implicit call.
    ''' </summary>
    Shared ReadOnly s_keywords As String() = {"#if", "#elseif", "#else", "#end if", "#const", "defbyte", "defbool", "defint", "deflng", "defsng", "defdbl", "defcur", "defdate", "defstr", "defvar", "defobj", "rem", "public", "private", "static", "dim", "redim", "redim preserve", "const", "enum", "end enum", "type", "end type", "event", "implements", "sub", "end sub", "function", "end function", "declare sub", "declare function", "property get", "property let", "property set", "end property", "option explicit", "option compare", "option base", "option private", "for", "for each", "next", "while", "wend", "with", "end with", "do", "do while", "do until", "loop", "loop while", "loop until", "exit sub", "exit function", "exit property", "exit for", "exit do", "if", "elseif", "else", "end if", "select case", "case else", "case", "end select", "goto", "gosub", "return", "on error", "resume", "call", "lset", "rset", "let", "set", "erase", "line input", "get", "put", "close", "input", "lock", "unlock", "open", "error", "raiseevent", "stop", "end", "on local"}
    Shared ReadOnly s_methods As String() = {"mid", "name", "width", "load", "unload"}
    ''' <summary>
    ''' Maps old spellings to their canonical keywords; it is filled by the shared constructor.
    ''' </summary>
    Shared ReadOnly s_obsoleteKeywords As New StringDictionary(Of String)
    ''' <summary>
    ''' Matches an underscore continuation, its line break and the next line's leading whitespace,
    ''' so each continuation collapses into a single space.
    ''' </summary>
    Shared ReadOnly s_reSingleLine As New Regex("_[ \t]*\r?\n\s*", RegexOptions.Compiled)
    ''' <summary>
    ''' The greedy group eats every CRLF-terminated line, so "chars" is the text after the last
    ''' CRLF; for "ab\r\n  " the column is 2.
    ''' </summary>
    Shared ReadOnly s_reColumn As New Regex("^(.*\r\n)*(?<chars>.*)$", RegexOptions.Compiled)

    Shared Sub New()
        s_obsoleteKeywords.Add("endif", "end if")
        s_obsoleteKeywords.Add("#endif", "#end if")
    End Sub

    ''' <summary>
    ''' ProjectItem, StartIndex and _length must be set before Parse, because Parse reads Text
    ''' through them; Parse fills the read-only fields ByRef.
    ''' </summary>
    Public Sub New(projectItem As VBProjectItem, startIndex As Integer, length As Integer)

        Me.ProjectItem = projectItem
        Me.StartIndex = startIndex
        Me._length = length
        Me.Parse(Keyword, Scope, Modifiers, _argumentIndex)

    End Sub

    ''' <summary>
    ''' Takes tokens with spaces kept and detects "target = value" without Let. It needs at least
    ''' three tokens, an "=" somewhere, and a first word other than those that use "=" for their own
    ''' syntax.
    ''' </summary>
    Private Function CheckIsAssignment(tokens As String()) As Boolean

        If tokens.Length >= 3 AndAlso Array.IndexOf(tokens, "=") >= 0 AndAlso Not tokens(0).IsAnyOf({"for", "if", "elseif", "do", "loop", "while", "const", "case", "on", "call", "rem"}) Then

            Dim nesting = 0

            For i As Integer = 0 To tokens.Length - 1
                Select Case tokens(i)
                    Case "("
                        nesting += 1
                    Case ")"
                        nesting -= 1
                    Case Else
                        ' At nesting level zero, the first space-led token decides the result. If
                        ' "(" follows it, the scan goes on, since that may be an indexed target.
                        ' Otherwise the statement is an assignment only if "=" comes next.
                        If tokens(i).StartsWithChar(" "c) AndAlso nesting = 0 Then
                            Dim nextToken As String = String.Empty
                            If i < tokens.Length - 1 Then nextToken = tokens(i + 1)
                            If nextToken = "(" Then
                                Continue For
                            Else
                                Return nextToken = "="
                            End If
                        ElseIf tokens(i) = "=" AndAlso nesting = 0 Then
                            Return True
                        End If
                End Select
            Next
        End If

        Return False

    End Function

    Public ReadOnly Modifiers As SymbolModifiers = SymbolModifiers.None
    Public ReadOnly ProjectItem As VBProjectItem
    Public ReadOnly Scope As SymbolScope = SymbolScope.None
    Public ReadOnly StartIndex As Integer
    ''' <summary>
    ''' Always lowercase after Parse; synthetic kinds end in "§".
    ''' </summary>
    Public Keyword As String = String.Empty

    ''' <summary>
    ''' Character offset into CodeTextSingleLine where the arguments start; it is the summed length
    ''' of the tokens Parse consumed.
    ''' </summary>
    Private ReadOnly _argumentIndex As Integer
    Private ReadOnly _length As Integer
    Private _arguments As List(Of VBArgument)
    Private _symbols As VBSymbolCollection

    Public Function GetArgumentTokens(keepSpaces As Boolean) As String()
        Return ParseHelpers.GetTokens(Me.ArgumentText, keepSpaces)
    End Function

    ''' <summary>
    ''' Returns the leading run of letters, digits, "_" or "£" for a label§ statement, and an empty
    ''' string for any other statement.
    ''' </summary>
    Public Function GetLabelName() As String

        If Me.Keyword = "label§" Then
            Return Regex.Match(Me.CodeText, "^[\p{L}\d_£]+", RegexOptions.IgnoreCase).Value
        Else
            Return String.Empty
        End If
    End Function

    Public Function GetTokens(keepSpaces As Boolean) As String()
        Return ParseHelpers.GetTokens(Me.CodeTextSingleLine, keepSpaces)
    End Function

    ''' <summary>
    ''' Walks back to the previous line feed. Only spaces and tabs may precede the statement, or a
    ''' digit run that starts the line. With "10 Foo:" this returns true, while with "  10 Foo:" the
    ''' space before the digits returns false. Reaching the start of the source also returns true.
    ''' </summary>
    Private Function IsFirstOnLine() As Boolean

        If Me.Column = 0 Then Return True

        Dim seenDigit As Boolean = False

        For i As Integer = Me.StartIndex - 1 To 0 Step -1
            Select Case Me.ProjectItem.SourceCode.Chars(i)
                Case ChrW(10)
                    Return True
                Case Else
                    If Char.IsDigit(Me.ProjectItem.SourceCode.Chars(i)) Then
                        seenDigit = True
                    ElseIf seenDigit Then
                        Return False
                    ElseIf Not (Me.ProjectItem.SourceCode.Chars(i) = " "c OrElse Me.ProjectItem.SourceCode.Chars(i) = ChrW(9)) Then
                        Return False
                    End If
            End Select
        Next

        Return True

    End Function

    Public Function IsProcedureEnd() As Boolean
        Return Me.Keyword = "end sub" OrElse Me.Keyword = "end function" OrElse Me.Keyword = "end property"
    End Function

    Public Function IsRemarkOrEmpty(Optional excludeSpecialPragmas As Boolean = False) As Boolean

        If Me.Keyword = "pragma§" AndAlso excludeSpecialPragmas = True Then
            Return Not Regex.IsMatch(Me.CodeText, VBPragmas.GetPattern("insertstatement", "replacestatement", "preinclude", "postinclude") + "\b", RegexOptions.IgnoreCase)
        Else
            Return Me.Keyword.IsAnyOf(String.Empty, "rem", "pragma§", "excluded§", "ignored§", "remarked§")
        End If

    End Function

    Private Sub Parse(ByRef keyword As String, ByRef scope As SymbolScope, ByRef modifiers As SymbolModifiers, ByRef argumentIndex As Integer)

        ' Spaces are kept so that the token lengths add up to character offsets in
        ' CodeTextSingleLine, which the loop at the end relies on.
        Dim tokens As String() = Me.GetTokens(True)

        keyword = tokens(0).ToLower
        scope = SymbolScope.None
        modifiers = SymbolModifiers.None
        argumentIndex = 0

        Dim tokenIndex = 0

        ' token holds the word after the keyword, and tokenIndex moves past whatever AdvanceIndex
        ' consumed.
        Dim token As String = ParseHelpers.AdvanceIndex(tokens, tokenIndex)
        ' The enclosing symbol decides the enum-member, type-member, Dim and Const cases below.
        Dim currentSymbol As VBSymbol = Me.ProjectItem.PeekSymbol

        ' "Public Static Function F" gives scope public, modifier Static and keyword "function".
        ' Global is treated as Public.
        If keyword.IsAnyOf("public", "private", "friend", "global") Then

            If keyword.EqualStrings("global") Then keyword = "public"

            scope = VBSymbols.ParseScope(keyword)

            If token.EqualStrings("static") Then
                modifiers = SymbolModifiers.Static
                token = ParseHelpers.AdvanceIndex(tokens, tokenIndex)
            End If

            If token.IsAnyOf("sub", "function", "property", "declare", "event", "enum", "type", "const") Then
                keyword = token.ToLower
                token = ParseHelpers.AdvanceIndex(tokens, tokenIndex)
            End If

        ElseIf keyword = "static" Then

            modifiers = SymbolModifiers.Static

            ' Outside a code block, the word after Static becomes the keyword; inside a procedure
            ' the keyword stays "static".
            If Not currentSymbol.IsCodeBlock Then
                keyword = token.ToLower
                token = ParseHelpers.AdvanceIndex(tokens, tokenIndex)
            End If
        End If

        If keyword.Length = 0 Then

        ElseIf s_obsoleteKeywords.ContainsKey(keyword) Then

            keyword = s_obsoleteKeywords(keyword)

        ElseIf keyword.StartsWithChar("#"c) Then
            ' A split "#End If" becomes "#end if"; every other directive keeps its first token.
            If tokenIndex < tokens.Length AndAlso tokens(tokenIndex).ToLower = "if" Then keyword = "#end if"

        ElseIf tokens.Length = 2 AndAlso ParseHelpers.CheckLabel(Me.Text) AndAlso Me.IsFirstOnLine Then
            keyword = "label§"

        ElseIf keyword = "'" Then
            If VBPragmas.IsPragma(Me.CodeText) = True Then keyword = "pragma§" Else keyword = "rem"

        ElseIf currentSymbol.Kind = SymbolKind.Enum AndAlso Not (keyword = "end" AndAlso token.IsAnyOf("enum")) Then
            keyword = "enumitem§"
            tokenIndex = 0

        ElseIf currentSymbol.Kind = SymbolKind.Type AndAlso Not (keyword = "end" AndAlso token.IsAnyOf("type")) Then
            keyword = "typeitem§"
            tokenIndex = 0

        ElseIf keyword = "dim" AndAlso Not currentSymbol.IsCodeBlock Then
            keyword = "private"

        ElseIf keyword = "const" Then

            If currentSymbol.IsCodeBlock Then keyword = "const§"

        ElseIf keyword = "if" AndAlso Me.Delimiter.IsAnyOf(String.Empty, " ", ":", ": ", " : ") Then ' Distinguish between block and line "If"...

            If Not System.Text.RegularExpressions.Regex.IsMatch(Me.SourceCode.Substring(Me.StartIndex + _length), "^\s*('|rem\b)", RegexOptions.IgnoreCase) Then
                keyword = "if§"  ' not followed by a remark => it's a single-line "If" statement
            End If

        ElseIf tokenIndex < tokens.Length AndAlso Array.IndexOf(s_keywords, keyword & " " & token.ToLower) >= 0 Then
            keyword &= (" " + token.ToLower)
            ParseHelpers.AdvanceIndex(tokens, tokenIndex)
            If keyword = "on local" Then
                keyword = "on error"
                ParseHelpers.AdvanceIndex(tokens, tokenIndex) ' also advance "error"
            End If

        ElseIf keyword = "on" Then 'handle On Goto statements
            'check for on-goto handling
            For j As Integer = tokenIndex To tokens.Length - 1
                If tokens(j).IsAnyOf("goto", "gosub") Then
                    keyword = "on " & tokens(j).ToLower
                    Exit For
                End If
            Next

        ElseIf keyword = "call" AndAlso tokens(tokenIndex).IsAnyOf("Load", "Unload") Then
            keyword = tokens(tokenIndex).ToLower
            tokenIndex += 1

            If tokens(tokenIndex) = "(" AndAlso tokens(tokens.Length - 2) = ")" Then
                tokenIndex += 1
                tokens(tokens.Length - 2) = String.Empty
                ReDim Preserve tokens(tokens.Length - 2)
            End If

        ElseIf Me.CheckIsAssignment(tokens) Then
            keyword = "let§"
            tokenIndex = 0

        ElseIf Array.IndexOf(s_keywords, keyword) < 0 AndAlso Array.IndexOf(s_methods, keyword) < 0 Then
            keyword = "call§"
            tokenIndex = 0
        End If

        ' A tokenIndex of 0 gives an offset of 0, so ArgumentText is the whole single-line
        ' statement.
        For i As Integer = 0 To tokenIndex - 1
            argumentIndex += tokens(i).Length
        Next

    End Sub

    Public ReadOnly Property Arguments As List(Of VBArgument)
        Get
            If _arguments Is Nothing Then _arguments = New List(Of VBArgument)
            Return _arguments
        End Get
    End Property

    Public ReadOnly Property ArgumentText As String
        Get
            ' Valid only because Parse measured _argumentIndex on tokens of this same single-line
            ' text.
            Return Me.CodeTextSingleLine.Substring(_argumentIndex)
        End Get
    End Property

    Public ReadOnly Property CodeText As String
        Get
            Dim code As String = Me.Text.Trim
            ' Strips a trailing statement-separator colon, so "x = 1 :" gives "x = 1". Comments
            ' and labels keep their colon because there it is part of the text.
            If code.EndsWithChar(":"c) AndAlso Not code.StartsWithChar("'"c) AndAlso Not code.StartsWith("Rem ", StringComparison.OrdinalIgnoreCase) AndAlso Not ParseHelpers.CheckLabel(code) Then
                code = code.DeleteFromEnd(1).TrimEnd()
            End If
            Return code
        End Get
    End Property

    Public ReadOnly Property CodeTextSingleLine As String
        Get
            Return s_reSingleLine.Replace(Me.CodeText, " ").TrimStart()
        End Get
    End Property

    Public ReadOnly Property Column As Integer
        Get
            Return s_reColumn.Match(Me.SourceCode.Substring(0, Me.StartIndex)).Groups("chars").Length
        End Get
    End Property

    Public ReadOnly Property Delimiter As String
        Get
            ' Tells what ends the statement: " : " for a colon, CRLF for a line end, and " "
            ' otherwise.
            If Me.Text.EndsWithChar(":"c) Then
                Return " : "
            ElseIf Me.Text.EndsWith(ChrW(13) & ChrW(10), StringComparison.Ordinal) Then
                Return ChrW(13) & ChrW(10)
            Else
                Return " "
            End If
        End Get
    End Property

    Public ReadOnly Property HasArguments As Boolean
        Get
            ' Checks the backing field so that the list is not created just to test it.
            Return _arguments IsNot Nothing AndAlso _arguments.Count > 0
        End Get
    End Property

    Public ReadOnly Property HasSymbols As Boolean
        Get
            Return _symbols IsNot Nothing AndAlso _symbols.Count > 0
        End Get
    End Property

    Public ReadOnly Property Indent As String
        Get
            ' Returns the leading spaces and tabs of the statement text, or an empty string when
            ' the text is empty or all whitespace.
            For i As Integer = Me.StartIndex To Me.StartIndex + _length - 1
                Select Case Me.SourceCode.Chars(i)
                    Case " "c, ChrW(9)
                    Case Else
                        Return Me.SourceCode.Substring(Me.StartIndex, i - Me.StartIndex)
                End Select
            Next
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property Line As Integer
        Get
            Return Regex.Matches(Me.SourceCode.Substring(0, Me.StartIndex), "\r\n").Count + 1
        End Get
    End Property

    Private ReadOnly Property SourceCode As String
        Get
            Return Me.ProjectItem.SourceCode
        End Get
    End Property

    Public ReadOnly Property StatementIndex As Integer
        Get

            ' Linear search by reference; it returns -1 when the statement is not in its item's
            ' Statements list.
            For i As Integer = 0 To Me.ProjectItem.Statements.Count - 1
                If Me Is Me.ProjectItem.Statements(i) Then Return i
            Next

            Return -1

        End Get
    End Property

    Public ReadOnly Property Symbols As VBSymbolCollection
        Get
            If _symbols Is Nothing Then _symbols = New VBSymbolCollection
            Return _symbols
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            ' Raw slice of the source, which may include continuation lines, a trailing colon or a
            ' CRLF.
            Return Me.SourceCode.Substring(Me.StartIndex, _length)
        End Get
    End Property

End Class
