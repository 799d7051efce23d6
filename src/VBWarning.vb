Imports System.Text.RegularExpressions
Imports VBLibrary

Public Class VBWarning
   ''' <summary>
   ''' One-based line of the remark in the project item's converted text; StatementLineNumber
   ''' subtracts 1 to index it.
   ''' </summary>
   Public ReadOnly LineNumber As Int32
   Public ReadOnly ProjectItem As VBProjectItem
#Region "Private"
   ''' <summary>
   ''' These four constants are found by reflection in GetText as the kind name plus "Text", so
   ''' renaming them breaks header lookup. GetWarningKind(String) also matches them against the
   ''' uppercased remark.
   ''' </summary>
   Private Const InfoText As String = "CONVERSAO_INFO"
   Private Const IssueText As String = "CONVERSAO_ERRO"
   Private Const ToDoText As String = "CONVERSAO_TODO"
   Private Const WarningText As String = "CONVERSAO_AVISO"
   ''' <summary>
   ''' Raw remark line that every derived property parses again on each access.
   ''' </summary>
   Private ReadOnly _code As String
#End Region
 
#Region "Sub New"
   Public Sub New(ByVal prjItem As VBProjectItem, ByVal linNumber As Int32, ByVal code As String)
      Me.ProjectItem = prjItem
      Me.LineNumber = linNumber
      Me._code = code
   End Sub
#End Region

#Region "Funzioni Shared"
   Public Shared Function CheckWarningIsEnabled(ByVal warningID As VB6WarningID, ByVal context As VBSymbol) As Boolean
      If context IsNot Nothing Then
         Dim curSymb As VBSymbol = context
         Dim warningCategory As WarningCategory = GetWarningCategory(warningID)
         Dim warningKind As WarningKind = GetWarningKind(warningID)
         While curSymb IsNot Nothing
            For index As Integer = curSymb.PragmaCount - 1 To 0 Step -1
               Dim pragma As VBPragma = curSymb.Pragmas(index)
               If IsAnyOf(pragma.Name, "disablemessage", "enablemessage") Then
                  Dim enableMessage As Boolean = EqualStrings(pragma.Name, "enablemessage")
                  ' The argument is hex text, e.g. "0412" parses to &amp;H412 before comparison.
                  If Convert.ToInt32(pragma.Arguments(0), 16) = warningID Then
                     Return enableMessage
                  End If
               ElseIf IsAnyOf(pragma.Name, "disablemessages", "enablemessages") Then
                  Dim enableMessages As Boolean = EqualStrings(pragma.Name, "enablemessages")
                  Select Case pragma.Arguments(0).ToLower()
                     Case "all"
                        Return enableMessages
                     Case "syntax"
                        If warningCategory = WarningCategory.Syntax Then
                           Return enableMessages
                        End If
                     Case "language"
                        If warningCategory = WarningCategory.Language Then
                           Return enableMessages
                        End If
                     Case "codeanalysis"
                        If warningCategory = WarningCategory.CodeAnalysis Then
                           Return enableMessages
                        End If
                     Case "library"
                        If warningCategory = WarningCategory.Library Then
                           Return enableMessages
                        End If
                     Case "info"
                        If warningKind = WarningKind.Info Then
                           Return enableMessages
                        End If
                     Case "todo"
                        If warningKind = WarningKind.ToDo Then
                           Return enableMessages
                        End If
                     Case "warning"
                        If warningKind = WarningKind.Warning Then
                           Return enableMessages
                        End If
                     Case "issue"
                        If warningKind = WarningKind.Issue Then
                           Return enableMessages
                        End If
                  End Select
               End If
            Next
            curSymb = curSymb.Parent
         End While
      End If
      Return True
   End Function

   ''' <summary>
   ''' Indents four spaces per level, so level 2 gives eight spaces before the prefix. The line ends
   ''' with vbCrLf. A disabled warning yields an empty string so callers can concatenate
   ''' unconditionally.
   ''' </summary>
   Public Shared Function GetRemarkText(ByVal context As VBSymbol, ByVal warningId As VB6WarningID, ByVal indentLevel As Int32,
                                        ByVal ParamArray arguments As Object()) As String
      If CheckWarningIsEnabled(warningId, context) Then
         Dim message As String = GetText(warningId, arguments)
         Return Space(indentLevel * 4) & CStr(GetRemarkPrefix()) & " " & message & vbCrLf
      Else
         Return String.Empty
      End If
   End Function

   ''' <summary>
   ''' The message template is a public static field whose name equals the enum member name, filled
   ''' with String.Format placeholders. The header comes from the private constant chosen by the
   ''' warning kind.
   ''' </summary>
   Public Shared Function GetText(ByVal warningID As VB6WarningID, ByVal ParamArray arguments As Object()) As String
      Dim name As String = warningID.ToString
      Dim message As String = String.Format(Types.VB6WarningMessages.GetField(name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).GetValue(Nothing).ToString, arguments)
      ' The low nibble selects the kind; for example, &H412 gives kind value 2.
      Dim warningKind As WarningKind = CType(warningID And &HF, WarningKind)
      Dim warningHeader As String = Types.VBWarning.GetField(warningKind.ToString & "Text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing).ToString
      ' "X" on an Int32 enum pads to 8 digits, so &amp;H412 becomes "00000412" and Substring(4)
      ' keeps "0412".
      Return String.Format("{0} (#{1}): {2}", warningHeader, warningID.ToString("X").Substring(4), message)
   End Function

   ''' <summary>
   ''' Accepts any warning enum: the messages type is found in the same assembly by replacing
   ''' "WarningID" with "WarningMessages" in the type's full name. Templates here use § placeholders
   ''' through OutputCode.FormatCode.
   ''' </summary>
   Public Shared Function GetText(ByVal warningID As Object, ByVal ParamArray arguments As Object()) As String
      Dim idType As Type = warningID.GetType
      Dim messagesType As Type = idType.Assembly.GetType(idType.FullName.Replace("WarningID", "WarningMessages"))
      Dim name As String = warningID.ToString
      Dim message As String = OutputCode.FormatCode(messagesType.GetField(name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).GetValue(Nothing).ToString, arguments)
      ' The ID object must convert to Integer. "X8" then pads to eight digits so that Substring(4)
      ' keeps the last four.
      Dim warningValue As Integer = CInt(warningID)
      Dim warningKind As WarningKind = CType(warningValue And &HF, WarningKind)
      Dim warningHeader As String = Types.VBWarning.GetField(warningKind.ToString & "Text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing).ToString
      Return OutputCode.FormatCode("§0 (#§1): §2", warningHeader, warningValue.ToString("X8").Substring(4), message)
   End Function

   ''' <summary>
   ''' Returns the category of warning correspondent a specific warning.
   ''' </summary>
   ''' <param name="warningID">
   ''' Required warning.
   ''' </param>
   ''' <returns>
   ''' The category of specified warning.
   ''' </returns>
   Public Shared Function GetWarningCategory(ByVal warningID As VB6WarningID) As WarningCategory
      ' Each test checks only an upper bound, so the order matters, e.g. &amp;H500 falls to
      ' CodeAnalysis and &amp;H1200 to Syntax.
      If warningID <= &H4F8 Then 'syntax area (primari + secondari)
         Return WarningCategory.Syntax
      ElseIf warningID <= &H7F1 Then 'CodeAnalysis area (primari)
         Return WarningCategory.CodeAnalysis
      ElseIf warningID <= &H1178 Then 'Language + Sintassi (secondario)
         Return WarningCategory.Language
      ElseIf warningID <= &H12E8 Then 'Syntax (primario)
         Return WarningCategory.Syntax
      Else
         ' All bounds are inclusive, so &H12E8 is still Syntax and only higher values become
         ' Library.
         Return WarningCategory.Library
      End If
   End Function

   ''' <summary>
   ''' Masks the low four bits, the same rule GetText uses to pick the header.
   ''' </summary>
   Public Shared Function GetWarningKind(ByVal warningID As VB6WarningID) As WarningKind
      Return CType(warningID And &HF, WarningKind)
   End Function

   ''' <summary>
   ''' The prefix match is ordinal and case-sensitive, but the rest is uppercased before the tag
   ''' test, so lower-case tags still match. Returns None when either the prefix or a known tag is
   ''' missing.
   ''' </summary>
   Public Shared Function GetWarningKind(ByVal codeText As String) As WarningKind
      codeText = codeText.TrimStart
      Dim prefix As String = CStr(GetRemarkPrefix()) & " "
      If codeText.StartsWith(prefix, StringComparison.Ordinal) Then
         codeText = codeText.ToUpper.Substring(prefix.Length)
         If codeText.StartsWith(InfoText, StringComparison.Ordinal) Then
            Return WarningKind.Info
         ElseIf codeText.StartsWith(ToDoText, StringComparison.Ordinal) Then
            Return WarningKind.ToDo
         ElseIf codeText.StartsWith(WarningText, StringComparison.Ordinal) Then
            Return WarningKind.Warning
         ElseIf codeText.StartsWith(IssueText, StringComparison.Ordinal) Then
            Return WarningKind.Issue
         End If
      End If
      Return WarningKind.None
   End Function
#End Region

#Region "Properties"
   Public ReadOnly Property Kind As WarningKind
      Get
         Return GetWarningKind(Me._code)
      End Get
   End Property

   ''' <summary>
   ''' Splits at the ":" that GetText writes right after the "(#id)" tag, separating the header from
   ''' the message.
   ''' </summary>
   Public ReadOnly Property Message As String
      Get
         Return DeleteBeforeSubstring(Me._code, ":").Trim
      End Get
   End Property

   Public ReadOnly Property Project As VBProject
      Get
         Return Me.ProjectItem.Project
      End Get
   End Property

   ''' <summary>
   ''' Converts the one-based StatementLineNumber back to an index; 0 means no statement was found,
   ''' giving an empty string.
   ''' </summary>
   Public ReadOnly Property StatementCode As String
      Get
         Dim index As Int32 = Me.StatementLineNumber
         If index > 0 Then
            Dim codeText As New LineSplitter(Me.ProjectItem.NetCodeText)
            Return codeText(index - 1)
         End If
         Return String.Empty
      End Get
   End Property

   ''' <summary>
   ''' Starting at the remark's own line, returns the one-based number of the first line that does
   ''' not begin with the remark prefix. Returns 0 if only remark lines remain to the end.
   ''' </summary>
   Public ReadOnly Property StatementLineNumber As Int32
      Get
         Dim codeText As New LineSplitter(Me.ProjectItem.NetCodeText)
         For index As Int32 = Me.LineNumber - 1 To codeText.Length - 1
            If Not codeText(index).TrimStart.StartsWithChar(GetRemarkPrefix()) Then Return index + 1
         Next
         Return 0
      End Get
   End Property

   Public ReadOnly Property Text As String
      Get
         Return DeleteBeforeSubstring(Me._code, CStr(GetRemarkPrefix())).Trim
      End Get
   End Property

   Public ReadOnly Property WarningID As String
      Get
         ' Captures the four hex digits between "(#" and "):" in any case and uppercases them, so
         ' "(#04a2):" yields "04A2". A failed match yields an empty string.
         Return Regex.Match(Me._code, "\(#(?<id>[0-9A-F]{4})\):", RegexOptions.IgnoreCase).Groups("id").Value.ToUpper
      End Get
   End Property
#End Region

End Class
