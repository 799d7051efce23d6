Option Strict On

Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization

Partial Module TranslateHelpers

    ''' <summary>
    ''' Returns False when there is no symbol or project item; True only when the name resolves
    ''' to a project item that is a form.
    ''' </summary>
    Friend Function TypeNameIsForm(ByVal typeName As String, ByVal methodSymbol As VBSymbol) As Boolean
        If methodSymbol Is Nothing Then Return False
        Dim pi As VBProjectItem = methodSymbol.GetProjectItem(True)
        If pi Is Nothing Then Return False
        Dim typeSym As VBSymbol = pi.FindSymbol(typeName, Nothing, True, Nothing, "")
        Return typeSym IsNot Nothing AndAlso typeSym.IsProjectItem() AndAlso typeSym.GetProjectItem().IsForm
    End Function

    Public Function Unquote(ByVal text As String) As String
        ' Unquotes a string literal. 
        If IsQuoteDelimited(text) Then
            ' Drops the first and last characters and turns each \" into a plain quote. For
            ' example, "a\"b" in quotes becomes a"b.
            text = text.Substring(1, text.Length - 2).Replace("\""", """")
        End If
        Return text
    End Function

    Friend Function UnwrapGetDefaultMember(ByVal text As String) As String
        ' Unwraps a call to GetDefaultMember6, which is a helper function 
        ' for array-valued properties with indexers. 
        Dim length As Integer = GetDefaultMemberText.Length
        ' Expects text to be exactly GetDefaultMember6(...). It skips the 17-character name
        ' plus "(" and drops the final ")". For example, "GetDefaultMember6(arr, 1)" (25
        ' characters) yields Substring(18, 6) = "arr, 1".
        text = text.Substring(length + 1, text.Length - length - 2)

        ' Rewrites "arr, 1" as "arr(1)". The first argument may not contain a comma or
        ' bracket. Text without a comma is returned unchanged.
        Return System.Text.RegularExpressions.Regex.Replace(text, "^\s*(?<arr>[^,\(\[]+),\s*(?<args>.+)$", "${arr}(${args})")
    End Function

    Public Function UsesADOLibrary() As Boolean
        ' Checks whether ADODB.Recordset maps to the ADORecordset type. 
        Dim t As Type = ConvertTypeNameToNetType("ADODB.Recordset", Nothing, False)
        Return t IsNot Nothing AndAlso t.Name = "ADORecordset"
    End Function

    Friend Function UsesSetDefaultMember(ByVal text As String) As Boolean
        ' Tells whether the help function SetDefaultMember6 is used. 
        Return text.StartsWith(SetDefaultMemberText, StringComparison.Ordinal)
    End Function

    Public Function VB6ShortcutToNetKeys(ByVal shortcut As String) As String
        ' Converts a shortcut string (as entered in the VB6 Editor) into a 
        ' value in the .NET System.Windows.Forms.Keys enum that represents
        ' the virtual keycode of the shortcut and its modifiers (Shift, Ctrl, Alt).
        If String.IsNullOrEmpty(shortcut) Then Return "Keys.None"

        ' Parse and remove the modifier prefixes.
        Dim modifiers As String = String.Empty
        ' Prefixes are only recognized in the order +, ^, %. "+^A" gives Shift Or Control, but
        ' "^+A" leaves "+A", which falls to Keys.Unknown.
        If shortcut.StartsWithChar("+"c) Then
            modifiers &= "Keys.Shift Or "
            shortcut = shortcut.Substring(1)
        End If
        If shortcut.StartsWithChar("^"c) Then
            modifiers &= "Keys.Control Or "
            shortcut = shortcut.Substring(1)
        End If
        If shortcut.StartsWithChar("%"c) Then
            modifiers &= "Keys.Alt Or "
            shortcut = shortcut.Substring(1)
        End If

        ' Case ranges here compare strings, not single characters.
        Select Case shortcut.ToUpper()
            Case "A" To "Z"
                Return modifiers & "Keys." & shortcut

            Case "{F1}" To "{F9}", "{F10}" To "{F12}"
                Return modifiers & "Keys." & DeleteDelimiters(shortcut)

                ' A few special cases. 
            Case "{INSERT}"
                Return modifiers & "Keys.Insert"
            Case "{DEL}"
                Return modifiers & "Keys.Delete"
            Case "{BKSP}"
                Return modifiers & "Keys.Back"

            ' Unrecognized keys return Keys.Unknown, and any parsed modifiers are discarded.
            Case Else
                Return "Keys.Unknown"
        End Select

    End Function

    Friend Function WrapGetDefaultMember(ByVal text As String) As String
        ' The helper function GetDefaultMember6 is used to wrap 
        ' array-valued properties with indexers. Ugly, but effective. 
        If text = ")(" Then
            Return text
        ElseIf Regex.IsMatch(text, "^Clipboard6.GetData\(|^LoadResData6\(|^IIf\(|^\w+\.ReadProperty\(|^Choose\(|^Switch\(", _
            RegexOptions.IgnoreCase) Then
            Return text
        ElseIf IsSpecialConstant(text) Then
            Return text
        Else
            ' For example, "arr(1)" becomes "GetDefaultMember6(arr(1))".
            Return OutputCode.FormatCode("§0(§1)", GetDefaultMemberText, text)
        End If
    End Function

    Public Function XmlEncode(ByVal text As String) As String
        ' Encodes a string that will be embedded in an XML document. 
        Dim sb As New StringBuilder
        ' Each character is encoded on its own, so an "&" is never escaped twice. For example,
        ' a<"b becomes a&lt;&quot;b&quot;.
        For Each c As Char In FixNullString(text)
            Select Case c
                Case """"c
                    sb.Append("&quot;")
                Case "&"c
                    sb.Append("&amp;")
                Case "'"c
                    sb.Append("&apos;")
                Case "<"c
                    sb.Append("&lt;")
                Case ">"c
                    sb.Append("&gt;")
                Case Else
                    sb.Append(c)
            End Select
        Next

        Return TranslateHelpers.GetSBString(sb)
    End Function

    ''' <summary>
    ''' UnwrapGetDefaultMember relies on the length of this text, so it must match the helper
    ''' name exactly.
    ''' </summary>
    Friend ReadOnly Property GetDefaultMemberText() As String
        Get
            Return "GetDefaultMember6"
        End Get
    End Property

    Friend ReadOnly Property SetDefaultMemberText() As String
        Get
            Return "SetDefaultMember6"
        End Get
    End Property

End Module
