Imports System.Text.RegularExpressions
Imports VBLibrary

<DebuggerDisplay("{Name}")>
Public Class VBPragma

    Public ReadOnly Arguments As String()
    Public ReadOnly IsDisabled As Boolean
    Public ReadOnly IsValid As Boolean
    Public ReadOnly Name As String
    Public ReadOnly Scope As String
    Public ReadOnly SyntaxInfo As VBPragmaInfo
    Public ReadOnly Text As String

    Public Sub New(ByVal code As String)
        'Retrieve all elements from current pragma
        Dim match As Match = VBPragmas.PragmaRegex.Match(code)
        ' Lowercasing here lets the later comparisons against lowercase literals ignore the case
        ' used in source.
        Dim pragmaScope As String = match.Groups("scope").Value.ToLower
        Dim pragmaName As String = match.Groups("name").Value.ToLower
        ' {%NAME%} tokens are expanded before the arguments are split, so expansions can supply
        ' argument text.
        Dim pragmaText As String = Regex.Replace(match.Groups("text").Value.Trim, "{%(?<name>.+?)%}", AddressOf ReplaceEnvironmentVariables_CBK)

        'Split names with an explicit scope (e.g. scope.name) into scope and name
        Dim dotPos As Int32 = pragmaName.LastIndexOf("."c)
        ' A name written as "a.b" with no separate scope becomes scope "a" and name "b"; dotPos >
        ' 0 ignores a leading dot.
        If pragmaScope.Length = 0 AndAlso dotPos > 0 Then
            pragmaScope = pragmaName.Substring(0, dotPos)
            pragmaName = pragmaName.Substring(dotPos + 1)
        End If

        'Backup all provided arguments: we may want to add some defaults later...
        Dim args As New List(Of String)
        For Each x As Match In VBPragmas.ArgumentsRegex.Matches(pragmaText)
            ' Surrounding quotes are dropped and doubled quotes collapse to one.
            Dim arg As String = DeleteDelimiters(x.Groups("arg").Value, """"c)
            args.Add(arg.Replace("""""", """"))
        Next

        'Get corresponding pragma info
        Dim pragmaInfo As VBPragmaInfo = Nothing
        If VBPragmaInfo.PragmaDictionary.TryGetValue(pragmaName.ToLower, pragmaInfo) Then
            ' An alias lookup is normalized to the canonical lowercase name.
            pragmaName = pragmaInfo.Name.ToLower

            'Check the scope of the section the pragma argument was found in
            If pragmaInfo.ScopeRegex.IsMatch(pragmaScope) Then

                'If VBPragma requires no validation at all pass straight through...
                If pragmaInfo.Parameters.Count <> 1 OrElse Not IsAnyOf(pragmaInfo.Parameters(0).ValidationRegex.ToString, "^.+$", "^.*$") Then
                    'Check the number of arguments required validating the current pragma expression
                    If args.Count < pragmaInfo.MinArgs OrElse args.Count > pragmaInfo.Parameters.Count Then Return

                    'If necessary overwrite argument with its default value when specified
                    For i As Int32 = 0 To pragmaInfo.Parameters.Count - 1
                        ' Missing trailing arguments and empty ones take the parameter defaults;
                        ' then each argument must fully match its parameter's pattern. For
                        ' example, with two parameters, MinArgs 1 and one argument given, the
                        ' second is appended from its default.
                        If i >= args.Count Then
                            args.Add(pragmaInfo.Parameters(i).DefaultValue)
                        ElseIf String.IsNullOrEmpty(args(i)) Then
                            args(i) = pragmaInfo.Parameters(i).DefaultValue
                        End If
                        If Not pragmaInfo.Parameters(i).ValidationRegex.IsMatch(args(i)) Then Return
                    Next
                End If

                'Explicitly add 'project' scope to pragmas whose only valid scope is 'project'
                If pragmaScope.Length = 0 AndAlso pragmaInfo.ScopeRegex.ToString = FormatString("^(§0|)$", "project:") Then
                    pragmaScope = "project:"
                ElseIf IsAnyOf(pragmaName, "setoption") AndAlso IsAnyOf(args(0), "FixedStringsAsStructures") Then
                    ' setoption with FixedStringsAsStructures is also forced into project scope.
                    pragmaScope = "project:"
                End If

                ' For preprocess and postprocess, args(0) must compile as a pattern together with
                ' the unescaped replacement in args(1), and args(4) must compile too.
                If IsAnyOf(pragmaName, "preprocess", "postprocess") Then
                    Dim replacement As String
                    Try
                        replacement = Regex.Unescape(args(1))
                    Catch
                        Return
                    End Try
                    If Not IsValidRegex(args(0), replacement) Then Return
                    If Not IsValidRegex(args(4)) Then Return
                ElseIf IsAnyOf(pragmaName, "shiftindexes") Then
                    ' "False" becomes a pattern accepting only digits, arithmetic signs and
                    ' spaces, and "True" becomes ".+". Any other value must itself be a usable
                    ' regex.
                    If Not EqualStrings(args(0), "False") Then
                        If Not EqualStrings(args(0), "True") Then
                            If Not IsValidRegex(args(0)) Then Return
                        Else
                            args(0) = ".+"
                        End If
                    Else
                        args(0) = "^[0-9+\-\*\\\/ ]+$"
                    End If
                ElseIf IsAnyOf(pragmaName, "addlibrarypath") Then
                    If Not IsValidRegex(args(2)) Then Return
                ElseIf IsAnyOf(pragmaName, "setpragmaprefix") Then
                    If Not IsValidRegex(args(0)) Then Return
                ElseIf IsAnyOf(pragmaName, "lateboundproperties", "lateboundvariantmembers") Then
                    If Not IsValidRegex(args(0)) Then Return
                    If Not IsValidRegex(args(1)) Then Return
                ElseIf IsAnyOf(pragmaName, "lateboundmethods") Then
                    If Not IsValidRegex(args(0)) OrElse Not IsValidRegex(args(1)) Then Return
                    If Not IsValidRegex(args(2)) Then Return
                ElseIf IsAnyOf(pragmaName, "changeproperty") Then
                    If Not IsValidRegex(args(2)) Then Return
                    If Not IsValidRegex(args(3)) Then Return
                ElseIf IsAnyOf(pragmaName, "usenetmethods") Then
                    If Not IsValidRegex(args(0)) Then Return
                End If

                Me.IsDisabled = DebugHelpers.DisabledPragmasRegex.IsMatch(pragmaName)
                Me.IsValid = Not Me.IsDisabled
                Me.Name = pragmaName
                Me.Scope = pragmaScope
                Me.Text = pragmaText
                Me.Arguments = args.ToArray
                Me.SyntaxInfo = pragmaInfo
            End If
        End If
    End Sub

    ''' <summary>
    ''' AndAlso binds tighter than OrElse, giving three cases: the fixed names, project-scoped
    ''' preprocess, and project-scoped setoption ExcludeMethodBody.
    ''' </summary>
    Public Function CanOnlyAppearInPragmasFile() As Boolean
        Return IsAnyOf(Name, "addlibrarypath", "importtypelib", "setpragmaprefix", "precommand") OrElse
               Name = "preprocess" AndAlso Scope = "project:" OrElse
               Name = "setoption" AndAlso IsAnyOf(Arguments(0), "ExcludeMethodBody") AndAlso Scope = "project:"
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Equality compares only name and text; scope and parsed arguments are ignored.
        If Not TypeOf obj Is VBPragma Then Return MyBase.Equals(obj)
        Dim other As VBPragma = CType(obj, VBPragma)
        Return Name = other.Name AndAlso Text = other.Text
    End Function

    Public Function GetBooleanArgument(ByVal index As Int32) As Boolean
        ' Any value other than false or 0 counts as True.
        Return Not IsAnyOf(Arguments(index), "false", "0")
    End Function

    ''' <summary>
    ''' Compiles the patterns by running them against a dummy string, treating any exception as
    ''' invalid; the replacement is tested only when given.
    ''' </summary>
    Private Function IsValidRegex(ByVal searchPattern As String, Optional ByVal replacePattern As String = Nothing) As Boolean
        Try
            Regex.IsMatch("abcde", searchPattern)
        Catch
            Return False
        End Try
        If Not String.IsNullOrEmpty(replacePattern) Then
            Try
                Regex.Replace("abcde", searchPattern, replacePattern)
            Catch
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' DATE and TIME give the current short date or time; any other name is read from the
    ''' environment in upper case.
    ''' </summary>
    Private Function ReplaceEnvironmentVariables_CBK(ByVal ma As Match) As String
        Select Case ma.Groups("name").Value.ToUpper
            Case "DATE" : Return FormatDateTime(Now, DateFormat.ShortDate)
            Case "TIME" : Return FormatDateTime(Now, DateFormat.ShortTime)
            Case Else : Return Environment.GetEnvironmentVariable(ma.Groups("name").Value.ToUpper)
        End Select
    End Function

End Class
