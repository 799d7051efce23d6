''' <summary>
''' Builds generated source text in a StringBuilder and carries per-operation context. AppendCode
''' runs the text through FormatCode, whose Formatter expands two-character § escapes into tabs,
''' line breaks, numbered arguments or helper type names. It then splits the result into lines and
''' indents them, and AppendCodeLine adds that indent only at the start of a line. UnescapeString
''' doubles every § so literal text survives formatting, and OperationInfo bundles an operation type
''' with its solution, project, item, symbol, statement, code and a Cancel flag.
''' </summary>
Friend Module OutputCode
    Public Sub AppendCode(sb As Text.StringBuilder, text As String, ParamArray args() As Object)
        AppendCode(sb, 0, text, args)
    End Sub

    ''' <summary>
    ''' A negative indentLevel is treated as zero and gives four spaces per level, so level 2 gives
    ''' eight. Lines starting with "#" get no indent. CRLF follows every line but the last, and the
    ''' last is appended only when non-empty, so text ending in a line break leaves the buffer
    ''' ending in CRLF.
    ''' </summary>
    Public Sub AppendCode(sb As Text.StringBuilder, indentLevel As Integer, text As String, ParamArray args() As Object)
        If indentLevel < 0 AndAlso VBLibrary.VB6SpecialMethods.ConditionalBreak(0) Then Stop

        text = FormatCode(text, args)
        Dim lines = SplitLines(text)

        Dim indentText = Space(Math.Max(indentLevel, 0) * 4)
        For idx = 0 To lines.Length - 2
            Dim line = lines(idx)
            If line.StartsWithChar("#"c) Then
                AppendCodeLine(sb, String.Empty, line)
            Else
                AppendCodeLine(sb, indentText, line)
            End If
            sb.Append(vbCrLf)
        Next
        If lines(lines.Length - 1).Length > 0 Then
            AppendCodeLine(sb, indentText, lines(lines.Length - 1))
        End If
    End Sub

    Private Sub AppendCodeLine(sb As Text.StringBuilder, indentText As String, codeLine As String)
        ' AndAlso binds tighter than OrElse, so indent is added only at the buffer start or right
        ' after CRLF, and appending a line in pieces never indents mid-line. Lines that CheckLabel
        ' accepts stay unindented.
        If sb.Length < 2 OrElse sb(sb.Length - 2) = ControlChars.Cr AndAlso sb(sb.Length - 1) = ControlChars.Lf Then

            Dim isLabel = ParseHelpers.CheckLabel(codeLine)
            If Not isLabel Then sb.Append(indentText)

        End If
        sb.Append(codeLine)
    End Sub

    <Runtime.CompilerServices.Extension>
    Public Function FormatCode(text As String, ParamArray args() As Object) As String
        Return FormatString(text, args)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function FormatString(format As String, ParamArray args() As Object) As String
        Dim f As New Formatter(args)
        Return f.Format(format)
    End Function

    Private Structure Formatter
        Private ReadOnly _args() As Object

        Private Shared ReadOnly s_formatRegex As New System.Text.RegularExpressions.Regex("§.")

        Public Sub New(args() As Object)
            _args = args
        End Sub

        Public Function Format(text As String) As String

            Return s_formatRegex.Replace(text,
                                         AddressOf Evaluator)

        End Function

        ''' <summary>
        ''' The regex "§." matches § plus one character. Only one digit is read, so only arguments 0
        ''' to 9 are reachable. An unknown code or an out-of-range index returns the match
        ''' unchanged. For example, "§0 = §1" with args "x" and 5 gives "x = 5".
        ''' </summary>
        Private Function Evaluator(ma As Text.RegularExpressions.Match) As String

            Dim ms = ma.Value
            Select Case ms(1)
                Case "t"c
                    Return "    "
                Case "n"c
                    Return vbCrLf
                Case "0"c To "9"c
                    Dim i = Val(ms(1))
                    If i < _args.Length Then
                        Return _args(i).ToString
                    End If
                Case "§"c
                    Return "§"
                Case "h"c
                    Return Types.VB6Helpers.Name
                Case "s"c
                    Return Types.VB6Support.Name
                Case "v"c
                    Return Types.VB6VariantMethods.Name
                Case "p"c
                    Return Types.VBProject.Name
                Case "o"c
                    Return Types.VB6ObsoleteMethods.Name
            End Select

            Return ms
        End Function

    End Structure

    ''' <summary>
    ''' Doubling § makes "a§b" become "a§§b", which FormatCode turns back into "a§b".
    ''' </summary>
    Public Function UnescapeString(text As String) As String
        Return text.Replace("§", "§§")
    End Function
End Module

Public Structure OperationInfo
    Public Operation As OperationType

    Public Solution As VBSolution
    Public Project As VBProject
    Public ProjectItem As VBProjectItem
    Public Symbol As VBSymbol
    Public Statement As VBStatement
    Public Code As String
    Public Cancel As Boolean

    Friend Sub New(operation As OperationType, solution As VBSolution, Optional project As VBProject = Nothing, Optional projectItem As VBProjectItem = Nothing, Optional symbol As VBSymbol = Nothing, Optional statement As VBStatement = Nothing, Optional code As String = Nothing)
        Me.Operation = operation
        Me.Solution = solution
        Me.Project = project
        Me.ProjectItem = projectItem
        Me.Symbol = symbol
        Me.Statement = statement
        Me.Code = code
    End Sub
End Structure
