Imports System.Diagnostics.CodeAnalysis
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.CompilerServices
Imports VBLibrary

''' <summary>
''' Module members are shared and can be called unqualified anywhere in the assembly; Friend keeps
''' them out of other assemblies.
''' </summary>
Friend Module ParseHelpers

#Region "Windows API Functions"
    ''' <summary>
    ''' The handle APIs use Integer handles; ShellAndWait uses CloseHandle, OpenProcess and
    ''' WaitForSingleObject together to block until a spawned process ends.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="CloseHandle", exactspelling:=True, _
        CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Function CloseHandle(ByVal hObject As Integer) As Integer
    End Function

    ''' <summary>
    ''' A negative Short means the high bit is set, that is, the key is down right now;
    ''' CheckEscapeKeyIsPressed tests that sign, and FlushEscapeKey waits for a zero result.
    ''' </summary>
    <DllImport("user32", EntryPoint:="GetAsyncKeyState", _
        ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Function GetAsyncKeyState(ByVal vKey As Integer) As Short
    End Function

    <DllImport("user32", EntryPoint:="GetForegroundWindow", _
        ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Function GetForegroundWindow() As Integer
    End Function

    ''' <summary>
    ''' VBByRefStr lets the ANSI API write into the caller's String, so the caller must pass a
    ''' string already padded to the length it declares.
    ''' </summary>
    <DllImport("user32", EntryPoint:="GetWindowTextA", _
        ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Function GetWindowText(ByVal hWnd As Integer, _
                                   <MarshalAs(UnmanagedType.VBByRefStr)> ByRef buffer As String, _
                                   ByVal length As Integer) As Integer
    End Function

    <DllImport("kernel32", EntryPoint:="OpenProcess", _
        ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Function OpenProcess(ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, _
                                 ByVal dwProcessId As Integer) As Integer
    End Function

    <DllImport("kernel32", EntryPoint:="WaitForSingleObject", _
        ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Function WaitForSingleObject(ByVal hHandle As Integer, ByVal _
                                         dwMilliseconds As Integer) As Integer
    End Function
#End Region

#Region "Private Constants, Variables, Arrays"
    ''' <summary>
    ''' SYNCHRONIZE is the access right OpenProcess must grant for WaitForSingleObject to wait on
    ''' the process handle.
    ''' </summary>
    Private Const SYNCHRONIZE As Integer = &H100000
    ''' <summary>
    ''' As a VB Integer literal, &amp;HFFFFFFFF is -1, the value WaitForSingleObject treats as
    ''' wait-forever.
    ''' </summary>
    Private Const INFINITE As Integer = &HFFFFFFFF

    ''' <summary>
    ''' Holds the absolute names of the include files currently being expanded, innermost on top; if
    ''' a name is already present, its expansion is skipped, which breaks include cycles.
    ''' </summary>
    Private ReadOnly _currentIncludeFiles As New Stack(Of String)
    ''' <summary>
    ''' Guards the include stack and the two callback fields. SyncLock is re-entrant on the same
    ''' thread, so the nested calls made from the Regex.Replace callback don't deadlock.
    ''' </summary>
    Private ReadOnly _lockObject As New Object

    ''' <summary>
    ''' Matches a line that holds only a label: an identifier followed by a colon, or a line number
    ''' with an optional colon, plus trailing blanks. The lookahead rejects "Then:" and "Else:";
    ''' "MyLabel:" and "100" match.
    ''' </summary>
    Private ReadOnly _reLabel As New Regex("^(?!(then|else):)([\p{L}\d_£]+:|\d+:?)\s*$", _
                                           RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' The eol group marks where a statement ends: CRLF, a colon that isn't ":=", blanks after
    ''' Then/Else, blanks before a same-line Else that isn't Case Else, and blanks after a line
    ''' number. The rem group takes a whole comment, including continued lines. The unnamed
    ''' alternatives consume continuations, strings, type-char # and date literals, so colons inside
    ''' them are never seen as separators.
    ''' </summary>
    Private ReadOnly _reStmtInfo As New Regex("(?<eol>\r\n|:[ \t]*\r\n|:(?!=)|(?<=\bthen|\belse)[ \t]+|(?<!\bcase)[ \t]+(?=(_\s*)?else\b[ \t]*\S)|(?<=\r\n\d+)\s+)|[ \t]*(?<rem>'|\brem\b)(.*?[ \t]+_[ \t]*\r\n)*.*?\r\n|(?<=[ \t])_[ \t]*\r\n[ \t]*(\r\n\d+)?|""([^""\r\n]|"""")*?""|(?<=[a-z0-9_])#|#[0-9:/ APM]+#", _
                                              RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' The order of the alternatives matters: string literals and identifiers with a type char come
    ''' before numbers, and two-char operators come before single chars. For example, "x% = &amp;H1F
    ''' + 2" yields "x%", " ", "=", " ", "&amp;H1F", " ", "+", " ", "2". A run of blanks, together
    ''' with any " _" continuation, becomes one space token.
    ''' </summary>
    Private ReadOnly _reTokens As New Regex("(?<space>[ \t]+(_\s+)?)|""([^""]|"""")*""|[\p{L}£][\p{L}\d_£]*[%&!#@$]?(?![\p{L}\d_\[])|\d+(\.\d+)?([ed][+-]?\d+)?[%&!#@]?|&[ho][0-9a-f]+[%&]?|#[0-9:/ APM]+?#|#[\p{L}\d_]+[%&]?|\[.+?\]|<>|<=|>=|:=|[-+*/\\^<>=()',.&;!]", _
                                            RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Holds the first segment of the namespace of Types.ParseHelpers; IsLibraryName compares name
    ''' prefixes against it.
    ''' </summary>
    Private ReadOnly _vbMigration As String = Types.ParseHelpers.Namespace.Split("."c)(0)

#End Region

    ''' <summary>
    ''' Moves to the next token and skips at most one whitespace-only token, which is enough because
    ''' GetTokens merges each blank run into one token. Past the end it returns Nothing, and index
    ''' is left at or beyond tokens.Length.
    ''' </summary>
    Public Function AdvanceIndex(ByVal tokens() As String, ByRef index As Integer) As String
        index += 1

        If index < tokens.Length Then
            ' skip forward if the token is white space only
            If tokens(index).Trim.Length = 0 Then index += 1
            If index < tokens.Length Then Return tokens(index)
        End If
        ' if we reach the end return null
        Return Nothing
    End Function

''' <summary>
''' Callers pass a running counter so the API calls happen only when number is a multiple of 256;
''' the default 0 checks every time. It cancels only when Escape is down and the foreground window's
''' title contains this application's caption. In that case it throws UserCanceledException to
''' unwind the whole conversion.
''' </summary>
<SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
    Public Sub CheckEscapeKeyIsPressed(Optional ByVal number As Integer = 0)
        ' check every 256 calls
        If number Mod &H100 <> 0 Then Exit Sub
        ' exit if Escape isn't pressed at the moment
        If GetAsyncKeyState(Keys.Escape) >= 0 Then Exit Sub
        ' ensure that Escape is assigned to our application
        Dim title As String = Space(256)
        ' The 256-char padding gives the API room to write; whatever padding is left over stays in
        ' the string, which doesn't affect the Contains test.
        GetWindowText(GetForegroundWindow, title, title.Length)
        If title.Contains("VB Migration Tool") = False Then Exit Sub
        ' Ok, it's us: raise exception
        Throw New UserCanceledException("Conversão cancelada pelo usuário.")
    End Sub


    ''' <summary>
    ''' True only when the whole text is a label line as defined by _reLabel.
    ''' </summary>
    Public Function CheckLabel(ByVal text As String) As Boolean
        Return _reLabel.IsMatch(text)
    End Function

    ''' <summary>
    ''' Any Combine result without wildcards is normalized, so ".." segments are resolved and a
    ''' relative result becomes absolute against the process's current directory.
    ''' </summary>
    Public Function CombinePath(ByVal path1 As String, ByVal path2 As String) As String
        Dim result As String = IO.Path.Combine(path1, path2)

        ' add a full path normalization; the "\" of VB6 paths becomes the platform's separator,
        ' paths with wildcards keep the plain combined form.
        If result.ContainsChar("?"c) = False AndAlso result.ContainsChar("*"c) = False Then
            result = IO.Path.GetFullPath(result.Replace("\"c, IO.Path.DirectorySeparatorChar))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Scans from the end, counting ")" up and "(" down, so only a char outside every parenthesis
    ''' pair counts. For "a.b(c.d).e" and "." it returns 8, the dot before "e", and skips the dot
    ''' inside the parentheses. It returns -1 when there is no such char.
    ''' </summary>
    Public Function FindLastCharIndex(ByVal text As String, ByVal search As Char) As Integer
        Dim level As Integer = 0
        For i As Integer = text.Length - 1 To 0 Step -1
            Select Case text.Chars(i)
                Case "("c
                    level -= 1
                Case ")"c
                    level += 1
            End Select
            If text.Chars(i) = search AndAlso level = 0 Then Return i
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' With asSecondItem False it returns the word after "name="; otherwise it returns the word
    ''' before "=name". For the list "a=1 b=2", name "b" gives "2", and name "2" with asSecondItem
    ''' gives "b". The name is inserted as regex text, and \w+ stops the result at the first
    ''' non-word char.
    ''' </summary>
    Public Function FindNameInPairList(ByVal list As String, ByVal name As String, _
                                       Optional ByVal asSecondItem As Boolean = _
                                                                                False, _
                                       Optional ByVal defaultValue As String = Nothing) As String
        ' An empty list or name, like a failed match, yields defaultValue.
        If String.IsNullOrEmpty(list) OrElse String.IsNullOrEmpty(name) _
            Then Return defaultValue
        Dim pattern As String
        If asSecondItem = False Then
            pattern = "\b" & name & "=(?<res>\w+)"
        Else
            pattern = "\b(?<res>\w+)=" & name + "\b"
        End If
        Dim m As Match = Regex.Match(list, pattern, RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups("res").Value, defaultValue)
    End Function

    ''' <summary>
    ''' Returns the index of the first token at or after startIndex that equals one of
    ''' searchedTokens, ignoring case, while no parenthesis opened during the scan is still open. It
    ''' returns -1 when nothing matches.
    ''' </summary>
    Public Function FindToken(ByVal tokens() As String, ByVal startIndex As Integer, _
                              ByVal ParamArray searchedTokens() As String) As Integer
        ' nesting level of parentheses
        Dim level As Integer = 0

        ' lowercase all tokens to search
        For i As Integer = 0 To searchedTokens.Length - 1
            ' The lowercasing is done in place, so an array the caller passes explicitly comes
            ' back lowercased.
            searchedTokens(i) = searchedTokens(i).ToLower()
        Next i

        ' search for any token
        For i As Integer = startIndex To tokens.Length - 1
            Dim tok As String = tokens(i).ToLower()
            ' convert white-space-only tokens to a single white space
            If tok.Length > 0 AndAlso tok.Trim().Length = 0 _
                Then tok = " "

            ' Searching for " " finds any whitespace token, except one next to a "." token. A
            ' searched "(" or ")" at level 0 is returned before it changes the level.
            If level = 0 AndAlso Array.IndexOf(searchedTokens, tok) >= 0 Then
                If tok = " " Then
                    ' skip white spaces preceded or followed by a dot
                    If (i > 0 AndAlso tokens(i - 1) = ".") OrElse _
                       (i < tokens.Length - 1 AndAlso tokens(i + 1) = ".") _
                        Then Continue For
                    ' found!
                    Return i
                End If

                ' found!
                Return i
            ElseIf tok = "(" Then
                ' Tokens inside the parentheses opened here are not candidates until the matching
                ' ")" brings the level back to 0.
                level += 1
            ElseIf tok = ")" Then
                ' check for other token if not in parenthesis
                If level = 0 AndAlso Array.IndexOf(searchedTokens, tok) >= 0 _
                    Then Return i + 1
                ' If the scan starts inside parentheses, their closing ")" drives the level
                ' negative, so tokens after that enclosing group are not matched. For example,
                ' searching "," in the arguments of a call stops at the call's end.
                level -= 1
            End If
        Next
        ' not found
        Return -1
    End Function

    ''' <summary>
    ''' Adds up the lengths of tokens startIndex through endIndex inclusive. With spaces kept, this
    ''' is the character length of that span of source; for "a", " ", "=" from 0 to 2 it is 3.
    ''' </summary>
    Public Function FindTokenOffset(ByVal tokens() As String, ByVal startIndex As Integer, _
                                    ByVal endIndex As Integer) As Integer
        Dim length As Integer = 0
        For i As Integer = startIndex To endIndex
            length += tokens(i).Length
        Next
        Return length
    End Function

    ''' <summary>
    ''' Busy-waits until GetAsyncKeyState reads zero, so an Escape still held down doesn't trigger
    ''' the next CheckEscapeKeyIsPressed.
    ''' </summary>
    <SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
    Public Sub FlushEscapeKey()
        Do
        Loop Until GetAsyncKeyState(Keys.Escape) = 0
    End Sub

    ''' <summary>
    ''' Picks a .NET type for a VB6 constant literal by trying rules in order: string, date, Short,
    ''' Integer, Single, Decimal, Double, Boolean, vbNullString, special constants, then hex/octal.
    ''' For example, "12" gives Short, "40000" gives Integer, "3!" gives Single and "1.5" gives
    ''' Double. The value must not be empty, because its last char is read first.
    ''' </summary>
    Public Function GetConstantType(ByVal value As String) As Type
        ' get type specification character (if any)
        Dim spec As String = value.Substring(value.Length - 1)

        ' process string case
        If value.IsDelimitedString("""") Then Return GetType(String)

        ' Process Date case
        If value.IsDelimitedString("#") OrElse value.IsAnyOf("EmptyDate") _
            Then Return GetType(Date)

        ' process numeric case
        If spec = "%" OrElse Short.TryParse(value, Nothing) Then Return GetType(Short)
        ' A trailing "&" forces Integer even when the digits would fit a Short, because "5&" fails
        ' Short.TryParse and has no "%" char.
        If spec = "&" OrElse Integer.TryParse(value, Nothing) Then Return GetType(Integer)
        Select Case spec
            Case "!" : Return GetType(Single)
            Case "@" : Return GetType(Decimal)
        End Select
        ' Values reach this test only after Short, Integer, Single and Decimal have been ruled
        ' out, so any other number that parses becomes Double.
        If spec = "#" OrElse Double.TryParse(value, Nothing) Then Return GetType(Double)

        ' try with boolean values. They don't use type specifications
        If value.IsAnyOf("True", "False") Then Return GetType(Boolean)

        ' try with VBNullString constant
        If value.IsAnyOf("vbNullString") Then Return GetType(String)

        ' try with special handled constants
        If TranslateHelpers.IsSpecialConstant(value) Then Return GetType(Object)

        ' Handles signed or unsigned &H/&O literals that the earlier tests didn't recognize: it
        ' strips the sign, reads the digits after the two-char prefix in base 16 or 8, and applies
        ' the sign.
        If Regex.IsMatch(value, "^[+-]?(&O[0-7]+|&H[0-9A-F]+)$", RegexOptions.IgnoreCase) _
            Then
            ' for both octal and hexadecimal values
            Dim sign As Integer = 1
            If Regex.IsMatch(value, "^[+-]") Then
                If value.StartsWithChar("-"c) Then sign = -1
                value = value.Substring(1)
            End If
            Dim numBase As Integer = If(value.StartsWith("&H", StringComparison.OrdinalIgnoreCase), 16, 8)
            ' Convert.ToInt32 with base 16 reads eight hex digits as two's complement, so
            ' "FFFFFFFF" gives -1.
            Dim parsedValue As Integer = sign * Convert.ToInt32(value.Substring(2), numBase)

            ' convert back to smallest possible type
            value = parsedValue.ToString()
            ' The result is re-tested as decimal text: "&H7F" gives 127, which is Short, while
            ' "&H8000" gives 32768, which is Integer.
            If Short.TryParse(value, Nothing) Then Return GetType(Short) Else Return GetType(Integer)
        End If

        ' not found
        If VB6SpecialMethods.ConditionalBreak(0) Then Stop
        ' Nothing tells the caller that no rule recognized the literal.
        Return Nothing
    End Function

    ' return VB6-like type name for special types
    Public Function GetConstantTypeName(ByVal value As Object, _
                                        Optional ByVal netSyntax As Boolean = _
                                                                              False) _
        As String
        ' Int16, Int32 and Decimal map to the VB6 names Integer, Long and Currency, or to .NET
        ' keywords when netSyntax is set. Other types return their CLR Name, such as "String" or
        ' "Double", and Nothing gives "Object".
        If value Is Nothing Then Return "Object"

        Select Case value.GetType().Name
            Case "Int16" : Return If(netSyntax, "Short", "Integer")
            Case "Int32" : Return If(netSyntax, "Int32", "Long")
            Case "DateTime" : Return "Date"
            Case "Decimal" : Return If(netSyntax, "Decimal", "Currency")
            Case Else : Return value.GetType().Name
        End Select
    End Function

    ''' <summary>
    ''' Resolves a ProgID to its CLSID, then reads the default value of InprocServer32, so only
    ''' in-process servers are found. It returns Nothing if a key is missing or the registered file
    ''' doesn't exist.
    ''' </summary>
    Public Function GetFileNameFromCOMClassName(ByVal className As String) As String
        ' get the name from the class CLSID section
        Dim key As String = className & "\ClsId"
        Dim regKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(key)
        If regKey Is Nothing Then Return Nothing
        Dim guid As String = regKey.GetValue(String.Empty).ToString()
        regKey.Close()

        ' now open the HKEY_CLASSES_ROOT\CLSID\{GUID}\InprocServer32 key
        key = "CLSID\" & guid & "\InprocServer32"
        regKey = Registry.ClassesRoot.OpenSubKey(key)
        If regKey Is Nothing Then
            ' if fails, try with the wow6432Node/CLSID
            key = "Wow6432Node\CLSID\" & guid & "\InprocServer32"
            regKey = Registry.ClassesRoot.OpenSubKey(key)
        End If
        If regKey Is Nothing Then Return Nothing
        Dim fileName As String = regKey.GetValue(String.Empty).ToString()
        regKey.Close()
        If IO.File.Exists(fileName) = False Then Return Nothing
        Return fileName
    End Function

    ''' <summary>
    ''' Reads the "VERSION 5.00" / "Begin {guid} name" header that must open the file, returns the
    ''' name and sets guid. If the file has no such header, it returns an empty string and leaves
    ''' guid unchanged.
    ''' </summary>
    Public Function GetProjectItemName(ByVal path As String, Optional ByRef guid As String = Nothing) _
        As String
        Dim code As String = ReadTextFile(path)
        Dim match As Match = Regex.Match(code, _
                                         "^VERSION 5.00\r\nBegin\s+{(?<guid>.+?)}\s+(?<name>.+?)\s+")
        If match.Success Then
            guid = match.Groups("guid").Value
            Return match.Groups("name").Value
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Get an array of start positions of each statement. Returns start positions, fills out lengths
    ''' </summary>
    Public Function GetStatementInfo(ByVal code As String, ByRef lengths As Integer()) _
        As Integer()
        ' The two lists are filled in step: results holds start offsets and lenResults the
        ' matching lengths. prevIndex marks where the next span begins.
        Dim results As New List(Of Integer)
        Dim lenResults As New List(Of Integer)
        Dim prevIndex As Integer = 0

        ' Empty or Nothing code gives two empty arrays instead of running the regex.
        If String.IsNullOrEmpty(code) Then
            lengths = New Integer() {}
            Return New Integer() {}
        End If

        ' Loop on all statements, comments, blank lines
        For Each m As Match In _reStmtInfo.Matches(code)
            ' REM
            If m.Groups("rem").Success Then
                ' Code before a comment on the same line becomes its own span. For "x = 1 ' note"
                ' + CRLF, the spans are "x = 1" and " ' note" + CRLF, because the rem match
                ' includes the blanks before the quote and the line break.
                If m.Index > prevIndex Then
                    results.Add(prevIndex)
                    lenResults.Add(m.Index - prevIndex)
                End If
                results.Add(m.Index)
                lenResults.Add(m.Length)
                prevIndex = m.Index + m.Length

            ElseIf m.Groups("eol").Success Then
                ' this is the end of a line, or the colon separator
                ' if there's a pending underscore then capture it.
                If code.Chars(prevIndex) = "_"c _
                    Then prevIndex += 1

                ' Each span runs from prevIndex through the end of its separator, so the colon,
                ' the CRLF or the blanks after Then are counted in the statement's length. For "a
                ' = 1: b = 2" + CRLF, this gives start 0 with length 6, and start 6 with length 8.
                ' Strings, continuations and dates match neither branch and simply stay inside the
                ' current span, and text after the last separator gets no span.
                results.Add(prevIndex)
                lenResults.Add(m.Index + m.Length - prevIndex)
                prevIndex = m.Index + m.Length
            End If
        Next m

        lengths = lenResults.ToArray
        Return results.ToArray
    End Function

    ''' <summary>
    ''' Break a piece of code into tokens for easier parsing
    ''' </summary>

    Public Function GetTokens(ByVal text As String, ByVal keepSpaces As Boolean) _
        As String()
        ' Only regex matches are collected, so chars that no alternative matches are dropped from
        ' the output. When keepSpaces is False, blank tokens and line continuations are left out.
        Dim results As New List(Of String)

        ' tokenize
        For Each m As Match In _reTokens.Matches(text)
            ' append if this isn't a space or if we want to keep them
            If keepSpaces OrElse m.Groups("space").Success = False Then _
                results.Add(m.Value)
        Next

        ' add an empty token at the end; simplifies parsing
        results.Add(String.Empty)

        ' The appended empty string means lookahead such as tokens(index + 1) at the last real
        ' token stays in range.
        Return results.ToArray()
    End Function

    Public Function GetTypelibFileName(ByVal fileName As String, ByVal guid As String, _
                                       ByVal version As String, _
                                       ByVal lcid As String, ByVal prj As VBProject) _
        As String
        ' A non-Nothing result from the special rules is returned as is; the registry is read only
        ' when they give nothing.
        Dim pathName As String = SpecialRulesManager.GetTypelibFileName(fileName, _
                                                                        guid, version, _
                                                                        lcid, prj)
        ' search in the registry, only if not already found
        If pathName Is Nothing Then
            Dim regKey As RegistryKey
            ' guid, version and lcid fill the TypeLib\{guid}\version\lcid\win32 subkey whose
            ' default value holds the library path.
            Dim subKey As String = _
                    OutputCode.FormatString("TypeLib\{§0}\§1\§2\win32", guid, _
                                            version, lcid)
            Try
                regKey = Registry.ClassesRoot.OpenSubKey(subKey)

                ' A missing key and a failure while opening it are both logged as TypeLibError
                ' against the guid, and both yield Nothing.
                If regKey Is Nothing Then
                    prj.Solution.LogException(ParserMessageCategory.TypeLibError, _
                        My.Resources.LibraryRegistryKeyNotFound, guid)
                    Return Nothing
                End If
            Catch ex As Exception
                prj.Solution.LogException(ParserMessageCategory.TypeLibError, _
                        My.Resources.ErrorOpeningLibraryRegistryKey, guid)
                Return Nothing
            End Try
            pathName = regKey.GetValue(String.Empty).ToString
            regKey.Close()
            ' Only the file-name part is compared, ignoring case, so the library may be registered
            ' in any folder. However, its name must equal the one the project references,
            ' otherwise the mismatch is logged and Nothing is returned.
            If String.Compare(IO.Path.GetFileName(pathName), fileName, True) <> 0 _
                Then
                prj.Solution.LogException(ParserMessageCategory.TypeLibError, _
                            My.Resources.LibraryPathOnProjectFileNotMatch, guid)
                Return Nothing
            End If
        End If
        Return pathName
    End Function

    Public Function GetTypelibFriendlyName(ByVal fileName As String, _
                                           ByVal guid As String, _
                                           ByVal version As String, ByVal lcid As String, _
                                           ByVal prj As VBProject) As String
        ' Tries the type-library index first. If the library isn't indexed, it resolves the file,
        ' builds an interop assembly, and repeats the lookup only when that build returns
        ' non-Nothing.
        Dim tlbInfo As TypeLibInfo = TypeLibIndex.SearchByGuid(guid, version)
        If tlbInfo IsNot Nothing Then Return tlbInfo.Name

        Dim assemblyName As String = String.Empty
        fileName = VBProjectReference.GetTypeLibFileName(fileName, guid, version, lcid, _
                                                         prj.FilePath, assemblyName, prj)

        If fileName IsNot Nothing Then
            If VBProjectReference.CreateInteropAssembly(fileName, guid, version, _
                                                        lcid, prj, assemblyName, _
                                                        False, True) IsNot Nothing Then
                tlbInfo = TypeLibIndex.SearchByGuid(guid, version)
                If tlbInfo IsNot Nothing Then Return tlbInfo.Name
            End If
        End If
        ' if everything fails
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the VB6ObjectAttribute of ty, or of ty2 when ty has none. Either type may be
    ''' Nothing, and the result is Nothing when neither type has the attribute.
    ''' </summary>
    Public Function GetVB6ObjectAttribute(ByVal ty As Type, _
                                          Optional ByVal ty2 As Type = Nothing) _
        As VB6ObjectAttribute
        Dim att As VB6ObjectAttribute = Nothing
        If ty IsNot Nothing Then att = ty.GetCustomAttribute(Of VB6ObjectAttribute)()
        If att Is Nothing AndAlso ty2 IsNot Nothing _
            Then att = ty2.GetCustomAttribute(Of VB6ObjectAttribute)()
        Return att
    End Function

    ''' <summary>
    ''' These are the comparison operators plus Eqv, Imp and Like, matched as the operator text
    ''' appears in tokens.
    ''' </summary>
    Public Function IsBooleanOperator(ByVal opName As String) As Boolean
        Return opName.IsAnyOf("=", "<>", "<", "<=", ">", ">=", "eqv", "imp", "like")
    End Function


    ''' <summary>
    ''' A type qualifies in one of two ways: it is marked TreatAsEnum, or it has the shape of a
    ''' TypeLib constants holder. That shape is an abstract class in an assembly marked
    ''' ImportedFromTypeLib, not a standard module, with public static fields, no constructor of any
    ''' access level, and no properties.
    ''' </summary>
    Public Function IsComClassWithConstants(ByVal ty As Type) As Boolean
        ' is this a class marked as TreatAsEnum?
        Dim att As VB6ObjectAttribute = ty.GetCustomAttribute(Of VB6ObjectAttribute)()
        If att IsNot Nothing AndAlso att.TreatAsEnum Then Return True
        ' is this a class imported from TypeLib with only constants 
        ' and without the same methods of a VB6 enum?
        Return ty.IsClass AndAlso ty.IsAbstract AndAlso _
               Attribute.IsDefined(ty.Assembly, Types.ImportedFromTypeLibAttribute, _
                                   True) AndAlso _
               ty.IsDefined(GetType(StandardModuleAttribute), False) = False AndAlso _
               ty.GetFields(BindingFlags.Public Or BindingFlags.Static).Length > 0 _
               AndAlso _
               ty.GetConstructors(BindingFlags.Public Or _
                                  BindingFlags.Instance Or BindingFlags.NonPublic).Length = _
               0 _
               AndAlso _
               ty.GetMethods(BindingFlags.Public Or BindingFlags.Static Or _
                             BindingFlags.Instance).Length = 4 AndAlso _
               ty.GetProperties(BindingFlags.Public Or BindingFlags.Static Or _
                                BindingFlags.Instance).Length = 0
    End Function

    ' returns true if a file with the specified name seems to be a 'pure data' file,
    ' such as an image or a sound file
    Public Function IsDataFile(ByVal fileName As String) As Boolean
        ' GetExtension returns the extension with its leading dot, and a name without an extension
        ' gives an empty string that matches nothing here.
        Return IO.Path.GetExtension(fileName).IsAnyOf(".ani", ".arj", ".avi", ".bmp", _
                                                      ".cab", ".chm", ".config", _
                                                      ".css", ".csv", ".cur", ".db", _
                                                      ".dib", ".doc", ".docx", ".dot", _
                                                      ".dtd", ".gif", ".hlp", ".htm", _
                                                      ".html", ".htx", ".ico", ".img", _
                                                      ".jpeg", ".jpg", ".key", ".mdb", _
                                                      ".mdf", ".mdn", ".mht", ".mhtml", _
                                                      ".mid", ".midi", ".mod", ".mov", _
                                                      ".mp3", ".mp4", ".mpeg", _
                                                      ".mpeg1", ".mpeg2", ".mpeg4", _
                                                      ".mpg", ".pic", ".pict", ".png", _
                                                      ".pps", ".ppt", ".reg", ".slk", _
                                                      ".snd", ".sql", ".tif", ".tiff", _
                                                      ".txt", ".udl", ".wav", ".wri", _
                                                      ".xhtml", ".xlm", ".xls", ".xlsx", _
                                                      ".xsl", ".xslt", ".zip")
    End Function

    ''' <summary>
    ''' Uses ordinal comparison and tries each delimiter in turn. A one-char text equal to the
    ''' delimiter both starts and ends with it, so it counts as delimited.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function IsDelimitedString(ByVal text As String, _
                                      ByVal ParamArray delimiters() As String) As Boolean
        For Each delimiter As String In delimiters
            If text.StartsWith(delimiter, StringComparison.Ordinal) AndAlso _
                text.EndsWith(delimiter, StringComparison.Ordinal) _
                Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Starting at a "(" token, it finds the matching ")". It returns True when that ")" is the
    ''' last token or is followed by anything other than "(", ")" or "." — for example "a(1) =" is
    ''' True and "a(1).b" is False. A token other than "(", or parentheses that never close, gives
    ''' False.
    ''' </summary>
    Public Function IsEndOfArrayName(ByVal tokens() As String, ByVal index As Integer) _
        As Boolean
        If tokens(index) = "(" Then
            Dim level As Integer = 0
            For i As Integer = index To tokens.Length - 1
                Select Case tokens(i)
                    Case "("
                        level += 1
                    Case ")"
                        level -= 1
                        If level = 0 _
                            Then Return i = tokens.Length - 1 OrElse _
                                        tokens(i + 1).IsAnyOfChar("("c, ")"c, "."c) = _
                                        False
                End Select
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' "#1" is a file number, while "#1/2/2000#" is a date literal and a lone "#" both start and
    ''' end with "#", so both give False.
    ''' </summary>
    Public Function IsFileNumber(ByVal token As String) As Boolean
        Return token.StartsWithChar("#"c) AndAlso token.EndsWithChar("#"c) = _
               False
    End Function

    ''' <summary>
    ''' True for the core WPF assemblies, mscorlib, and any name whose first dot segment is System
    ''' or Microsoft; for example, "System.Data" is True. Names starting with the PowerPacks
    ''' design-time prefix, and known PIAs when ignorePIAs is set, give False.
    ''' </summary>
    Public Function IsFrameworkName(ByVal name As String, _
                                    Optional ByVal ignorePIAs As Boolean = _
                                                                           False) _
        As Boolean
        If ignorePIAs AndAlso SpecialRulesManager.IsKnownPIA(name) _
            Then Return False
        ' exclude false assembly names that use framework namespaces
        If name.StartsWith("microsoft.visualbasic.powerpacks.vs", _
                           StringComparison.OrdinalIgnoreCase) Then Return False

        Return name.IsAnyOf("mscorlib", "PresentationFramework", "PresentationCore", _
                            "WindowsBase") OrElse _
            name.Split("."c)(0).IsAnyOf("System", "Microsoft")
    End Function

    ''' <summary>
    ''' The name needs a leading letter, then letters, digits or underscores, and an optional type
    ''' char. Unlike the tokenizer, it doesn't accept "£".
    ''' </summary>
    Public Function IsIdentifierName(ByVal text As String) As Boolean
        Return Regex.IsMatch(text, "^[\p{L}][\p{L}\d_]*[%&!#@$]?$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Uses a case-sensitive prefix test against the external-objects namespace or this assembly's
    ''' root namespace; Nothing gives False.
    ''' </summary>
    Public Function IsLibraryName(ByVal name As String) As Boolean
        Return name IsNot Nothing AndAlso _
               (name.StartsWith(ExternalObjectsHelpers.LibraryNamespace, _
                                    StringComparison.Ordinal) OrElse _
                name.StartsWith(_vbMigration, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Splits the text with a regex in which every known literal form is tried before the var
    ''' group. Any word that falls through to var marks the text as non-literal: "&amp;H10 + 2" is
    ''' True, and "x + 1" is False. Unmatched chars such as "=" are ignored, and empty text gives
    ''' True.
    ''' </summary>
    Public Function IsLiteralValue(ByVal text As String) As Boolean
        For Each m As Match In _
            Regex.Matches(text, _
                          "(""[^""]*""|#[^#]+#|[-+]?&H[0-9A-F]+|[-+]?&O[0-7]+|[-+0-9.]+([ed][+-]?\d+)?[%&!#@]?|True|False|Nothing|Empty|Null|[+*/\\^() -]|Now|Timer|(?<var>\w+))", _
                          RegexOptions.IgnoreCase)
            ' if there's any var group coverage, then this isn't a pure literal expression
            If m.Groups("var").Length > 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Accepts both VB6 keywords and full CLR names; Boolean, Date and Variant count as
    ''' non-numeric.
    ''' </summary>
    Public Function IsNumericTypeName(ByVal text As String) As Boolean
        Return text.IsAnyOf("Short", "Integer", "Long", "Single", "Double", "Currency", _
                            "Byte", _
                            "System.Int16", "System.Int32", "System.Single", _
                            "System.Double", "System.Decimal", "System.Byte")
    End Function

    ''' <summary>
    ''' Variant and Object are not scalar here, nor are CLR names such as "System.Int32".
    ''' </summary>
    Public Function IsScalarVB6Type(ByVal name As String) As Boolean
        Return name.IsAnyOf("Boolean", "Byte", "Integer", "Long", "Single", "Double", _
                            "Currency", "Date", "String")
    End Function

    ''' <summary>
    ''' \w+ accepts a single word, including digits and underscores; anything else has to pass
    ''' IsLiteralValue.
    ''' </summary>
    Public Function IsVariableOrLiteral(ByVal text As String) As Boolean
        If Regex.IsMatch(text, "^\w+$") OrElse IsLiteralValue(text) Then _
            Return True
        Return False
    End Function

    ''' <summary>
    ''' The pattern is wrapped in a group and anchored, so an alternation such as "a|b" must match
    ''' the whole text, ignoring case.
    ''' </summary>
    Public Function IsWordMatch(ByVal text As String, ByVal regexPattern As String) _
        As Boolean
        Return Regex.IsMatch(text, "^(" + regexPattern + ")$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Reads a type name plus at most one suffix: "*" and a length for fixed strings, or "." and a
    ''' member. With tokens "String", "*", "10" it returns "String*10" and advances index by 3. It
    ''' expects tokens without blanks and at least one token after the name.
    ''' </summary>
    Public Function ParseTypeName(ByVal tokens() As String, ByRef index As Integer) _
        As String
        Dim typeName As String = tokens(index)
        index += 1
        If tokens(index) = "*" OrElse tokens(index) = "." Then
            typeName += tokens(index) & tokens(index + 1)
            index += 2
        End If
        Return typeName
    End Function

    ''' <summary>
    ''' A relative fileName is resolved against currentDir. The same currentDir is passed down, so
    ''' relative includes inside included files also resolve against the top-level directory.
    ''' </summary>
    Public Function ProcessFileWithIncludePragmas(ByVal fileName As String, _
                                                  ByVal includePragma As String, _
                                                  ByVal currentDir As String) As String
        SyncLock _lockObject
            ' normalize path in case it's relative
            If IO.Path.IsPathRooted(fileName) = False _
                Then fileName = CombinePath(currentDir, fileName)

            ' avoid recursion
            If _currentIncludeFiles.Contains(fileName) _
                Then Return String.Empty

            Try
                _currentIncludeFiles.Push(fileName)
                Return ProcessIncludePragmas(ReadTextFile(fileName), _
                                             includePragma, currentDir)
            Finally
                ' Popping in Finally means an exception in a nested include doesn't leave the name
                ' on the stack, where it would block later expansions of that file.
                _currentIncludeFiles.Pop()
            End Try
        End SyncLock
    End Function


    Public Function ProcessIncludePragmas(ByVal text As String, _
                                          ByVal includePragma As String, _
                                          ByVal currentDir As String) As String
        SyncLock _lockObject
            If VBPragmas.Disabled Then Return text

            _currentIncludePragma = includePragma
            _currentIncludeDir = currentDir

            Dim pattern As String =
                    "(?<=^|\n)[ \t]*" & VBPragmas.GetPattern(includePragma) & _
                    "\s+(?<file>.+?)(\r\n|\n|$)"
            Return Regex.Replace(text, pattern, AddressOf ProcessIncludePragmas_CBK, _
                                 RegexOptions.IgnoreCase)
        End SyncLock
    End Function
    ''' <summary>
    ''' These fields are meaningful only while ProcessIncludePragmas holds the lock and
    ''' Regex.Replace is running.
    ''' </summary>
    Private _currentIncludeDir As String
    Private _currentIncludePragma As String

    Private Function ProcessIncludePragmas_CBK(ByVal m As Match) As String
        Return ProcessFileWithIncludePragmas(m.Groups("file").Value, _
                                             _currentIncludePragma, _currentIncludeDir) _
                                             & vbCrLf
    End Function

    ''' <summary>
    ''' Takes the braces-free GUID from the first ProjectGuid element of a project file. A missing
    ''' file reads as empty text and yields defaultValue.
    ''' </summary>
    Public Function ReadProjectGuid(ByVal prjFile As String, _
                                    Optional ByVal defaultValue As String = Nothing) _
        As String
        Dim code As String = ReadTextFile(prjFile)
        Dim match As Match = Regex.Match(code, _
                                         "<ProjectGuid>{(?<guid>.+?)}</ProjectGuid>")
        If match.Success Then Return match.Groups("guid").Value _
            Else Return defaultValue
    End Function

    ''' <summary>
    ''' The system ANSI code page, which Encoding.Default gives on Windows; VB6 sources use it.
    ''' </summary>
    Public Function AnsiEncoding() As Encoding
        ' For example, English cultures report code page 1252. Both reading and writing use this,
        ' so a file is written back in the encoding it was read with.
        Return Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage)
    End Function

    ''' <summary>
    ''' When throwIfError is False, read failures on an existing file are swallowed as well, and the
    ''' result is an empty string, just as for a missing file.
    ''' </summary>
    Public Function ReadTextFile(ByVal fileName As String, _
                                 Optional ByVal throwIfError As Boolean = False) _
        As String
        Try
            ' Read with the system ANSI code page. A missing file gives an empty string
            ' unless throwIfError is set; then the read is attempted so its exception reaches the
            ' caller.
            If IO.File.Exists(fileName) OrElse throwIfError _
                Then Return IO.File.ReadAllText(fileName, AnsiEncoding())
        Catch ex As Exception
            ' swallow exceptions
            If throwIfError Then Throw
        End Try
        ' not found
        Return String.Empty
    End Function

    ''' <summary>
    ''' Read tokens from current position until it finds one of the supplied tokens
    ''' </summary>

    Public Function ReadUntilToken(ByVal tokens() As String, ByRef index As Integer, _
                                   ByVal ParamArray searchedTokens() As String) _
        As String
        ' Joins the tokens from index up to, but not including, the first searched token, then
        ' moves index to it. If nothing is found, it returns an empty string and leaves index
        ' unchanged.
        Dim newIndex As Integer = FindToken(tokens, index, searchedTokens)
        Dim result As New StringBuilder()

        If newIndex >= 0 Then
            For n As Integer = index To newIndex - 1
                ' surround with white spaces if the adjacent token doesn't
                ' contain a white space and isn't an opening/closing parenthesis
                ' or a dot
                If n > index AndAlso _
                    tokens(n).IsAnyOfChar(" "c, "."c, ")"c) = False AndAlso _
                    tokens(n - 1).IsAnyOfChar(" "c, "-"c, "."c, "("c) = False _
                    Then result.Append(" "c)

                result.Append(tokens(n))
            Next
            index = newIndex
        End If
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Run an executable and wait until it terminates, capturing the output
    ''' </summary>
    ''' <param name="exePath">The path of the executable.</param>
    ''' <param name="command">The command line. Remember to enclose it within "&quot;.</param>
    ''' <param name="outputText">If specified, it returns the output text produced by the process</param>
    ''' <returns>The exit code from the executable, or <see cref="Integer.MinValue" /> if the process
    ''' couldn&apos;t be started</returns>
    Public Function RunExecutable(ByVal exePath As String, ByVal command As String, _
                                  Optional ByRef outputText As String = Nothing) _
        As Integer
        ' An empty or Nothing path is the only case that returns Integer.MinValue here. A relative
        ' path is resolved against the application's folder.
        If String.IsNullOrEmpty(exePath) Then Return Integer.MinValue

        If IO.Path.IsPathRooted(exePath) = False Then _
            exePath = CombinePath(My.Application.Info.DirectoryPath, exePath)

        ' run the process thanks to the Process class
        Dim buf As New StringBuilder()
        Dim prc As New Process()
        With prc.StartInfo
            .FileName = exePath
            .Arguments = command
            .UseShellExecute = False
            .CreateNoWindow = True
            .RedirectStandardOutput = True
            .RedirectStandardError = True
        End With
        ' stdout and stderr go into one buffer in arrival order. Each stream ends with a Nothing
        ' Data event, which AppendLine turns into an empty line.
        AddHandler prc.OutputDataReceived, Sub(s, e) buf.AppendLine(e.Data)
        AddHandler prc.ErrorDataReceived, Sub(s, e) buf.AppendLine(e.Data)
        prc.Start()
        prc.BeginOutputReadLine()
        prc.BeginErrorReadLine()

        ' Wait until it terminates
        prc.WaitForExit()
        outputText = buf.ToString()
        Return prc.ExitCode
    End Function

    ' Call the Windows' Shell command and wait until it terminates
    Public Sub ShellAndWait(ByVal cmdText As String, _
                            Optional ByVal style As AppWinStyle = _
                                                                  AppWinStyle.NormalFocus)
        ' With Wait False, Shell returns the process id at once. The process is then opened for
        ' SYNCHRONIZE and the handle is waited on without a time limit, which blocks the calling
        ' thread until the process exits.
        Dim processId As Integer = Shell(cmdText, style, False)
        Dim handle As Integer = OpenProcess(SYNCHRONIZE, 0, processId)
        WaitForSingleObject(handle, INFINITE)
        CloseHandle(handle)
    End Sub

    ''' <summary>
    ''' Takes a variable name (possibly with type char) and converts type char to related type name
    ''' </summary>

    Public Function TypeCharToTypeName(ByRef name As String, _
                                       Optional ByVal implicitTypes As String() = _
                                                                                  Nothing) _
        As String
        ' Strips a trailing type char from name (ByRef) and returns the VB6 type: "count%" becomes
        ' "count" and returns "Integer". File ids such as "#1" and names ending in a quote get no
        ' type from their last char.
        If name = String.Empty Then Return String.Empty
        Dim typeName As String = String.Empty
        Select Case name.Chars(name.Length - 1)
            Case "!"c : typeName = "Single"
            Case "#"c
                ' special care for the case of file identifiers
                If name.StartsWithChar("#"c) Then Exit Select
                typeName = "Double"
            Case "$"c : typeName = "String"
            Case "%"c : typeName = "Integer"
            Case "&"c : typeName = "Long"
            Case "@"c : typeName = "Currency"
                ' special care for the case of string literals
            Case """"c
        End Select

        If typeName.Length > 0 Then
            ' trim last char and return translated type
            name = name.Remove(name.Length - 1)
            Return typeName
        End If

        ' deal with implicit types: VB6 uses first char to spot the type
        If implicitTypes IsNot Nothing Then
            ' Asc of the uppercased name reads its first char, and implicitTypes is indexed from A
            ' = 0: "Total" gives 84 - 65 = 19, so implicitTypes(19) is used.
            Dim index As Integer = Asc(name.ToUpper) - Asc("A")
            If index >= 0 AndAlso index < implicitTypes.Length _
                Then Return implicitTypes(index)

            ' When the first char is outside the table, such as an underscore, it returns the
            ' common type if every entry is the same, otherwise an empty string.
            typeName = implicitTypes(0)
            For i As Integer = 1 To implicitTypes.Length - 1
                If implicitTypes(i) <> typeName _
                    Then Return String.Empty
            Next
        End If
        Return typeName
    End Function

    ''' <summary>
    ''' Overwrites the file in the system ANSI code page; chars missing from that page are replaced
    ''' by the encoding's fallback. Any exception results in False instead of being raised.
    ''' </summary>
    Public Function WriteTextFile(ByVal fileName As String, ByVal text As String) _
        As Boolean
        Try
            IO.File.WriteAllText(fileName, text, AnsiEncoding())
            Return True
        Catch
            Return False
        End Try
    End Function

End Module
