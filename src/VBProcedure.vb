''' <summary>
''' Tracks per-procedure state while VB statements are fed in one by one. Label definitions
''' (AddLabel) and jumps to labels (RegisterLabel) share a single LabelInfo per name through
''' GetLabelInfo. Each of those calls can only clear a label's CanBeConvertedToMethod or the
''' procedure's CanUseTryCatch, never set them back. Flags such as InsideErrorHandler, HasResumes
''' and OpenLabel carry over between calls, so results depend on statement order.
''' </summary>
Public Class VBProcedure
	Public ReadOnly LabelInfos As New List(Of LabelInfo)
	Public CanUseTryCatch As Boolean = True
	Public GeneratedLocalVars As New VBSymbolCollection()
	Public HasGosubs As Boolean
	Public HasGotos As Boolean
	Public HasOnErrorResumeNext As Boolean
	Public HasResumes As Boolean
	Public InsideErrorHandler As Boolean
	Public InsideMethodBody As Boolean
	Public OnErrorLabel As String
	Public OpenLabel As LabelInfo
	Public ProjectItem As VBProjectItem
	''' <summary>
	''' Index of the procedure's opening statement in ProjectItem.Statements;
	''' GetExecutableLinesCount starts just after it.
	''' </summary>
	Public StatIndex As Integer
	Public Sub AddGeneratedVariable(ByVal symb As VBSymbol)
		If Not Me.GeneratedLocalVars.Contains(symb) Then
			Me.GeneratedLocalVars.Add(symb)
		End If
	End Sub

	Public Function AddLabel(ByVal labelName As String, ByVal statIndex As Integer, ByVal projectItem As VBProjectItem) As LabelInfo
		Dim info As LabelInfo = Me.GetLabelInfo(labelName)
		info.StatIndex = statIndex
		info.CodeBlockLevel = projectItem.CodeBlockStack.Count
		info.IsInsideErrorHandler = Me.InsideErrorHandler
		' A label stays inline if its item is not a candidate, if any code block is open, or if a
		' Resume was already seen.
		If Not projectItem.CandidateForSeparateMethod OrElse info.CodeBlockLevel > 0 OrElse Me.HasResumes Then
			info.CanBeConvertedToMethod = False
		End If
		' Reaching the On Error target switches to error-handler mode. If that label was already
		' jumped to from the body, CanUseTryCatch is cleared below.
		If Functions.EqualStrings(labelName, Me.OnErrorLabel) Then
			info.CanBeConvertedToMethod = False
			If Me.InsideMethodBody OrElse info.IsReferenced Then
				info.IsReferencedFromMethodBody = True
				Me.InsideMethodBody = False
			End If
			info.IsReferenced = True
			Me.InsideErrorHandler = True
		End If
		' Only one label can be OpenLabel; when a second label arrives, both lose conversion.
		If Me.OpenLabel IsNot Nothing Then
			Me.OpenLabel.CanBeConvertedToMethod = False
			info.CanBeConvertedToMethod = False
		ElseIf info.CanBeConvertedToMethod Then
			Me.OpenLabel = info
		End If
		If Me.InsideErrorHandler AndAlso info.IsReferencedFromMethodBody Then
			Me.CanUseTryCatch = False
		End If
		Return info
	End Function

	Public Function CanUseTryFinally() As Boolean
		Return String.IsNullOrEmpty(Me.OnErrorLabel) AndAlso Not Me.HasOnErrorResumeNext AndAlso Not Me.HasResumes
	End Function

	Public Function GetExecutableLinesCount() As Integer
		Dim count As Integer = 0
		' Counts statements that are not remarks or empty, up to the first End Sub, End Function
		' or End Property. With the header at 10, a remark at 12 and End Sub at 14, the result is
		' 2.
		Dim firstIndex As Integer = Me.StatIndex + 1
		Dim lastIndex As Integer = Me.ProjectItem.Statements.Count - 1
		For i As Integer = firstIndex To lastIndex
			Dim statement As VBStatement = Me.ProjectItem.Statements(i)
			If Functions.IsAnyOf(statement.Keyword, New String() {"end sub", "end function", "end property"}) Then
				Return count
			End If
			If Not statement.IsRemarkOrEmpty(False) Then
				count += 1
			End If
		Next
		Return count
	End Function

	Public Function GetLabelInfo(ByVal labelName As String) As LabelInfo
		For Each existing As LabelInfo In Me.LabelInfos
			If Functions.EqualStrings(existing.Name, labelName) Then
				Return existing
			End If
		Next
		Dim newInfo As LabelInfo = New LabelInfo(labelName, Me)
		Me.LabelInfos.Add(newInfo)
		Return newInfo
	End Function

	Public Function IsLocalVariableGenerated(ByVal symb As VBSymbol, Optional ByVal markAsGenerated As Boolean = False) As Boolean
		' Membership is read before adding, so the first call with markAsGenerated True returns
		' False and later calls return True.
		Dim result As Boolean = Me.GeneratedLocalVars.Contains(symb)
		If markAsGenerated Then
			Me.AddGeneratedVariable(symb)
		End If
		Return result
	End Function

	Public Function RegisterLabel(ByVal labelName As String, ByVal keyword As String) As LabelInfo
		Dim info As LabelInfo = Me.GetLabelInfo(labelName)
		info.IsReferenced = True
		If Not Me.InsideErrorHandler Then
			info.IsReferencedFromMethodBody = True
		End If
		If Me.HasResumes Then
			info.CanBeConvertedToMethod = False
		End If
		' "on gosub" also contains "gosub". Plain GoSub targets keep conversion possible, while
		' every other keyword disables it.
		If keyword.Contains("gosub") Then
			info.IsGosubTarget = True
			Me.HasGosubs = True
			If keyword = "on gosub" Then
				info.CanBeConvertedToMethod = False
				Me.CanUseTryCatch = False
			End If
			Return info
		End If
		info.CanBeConvertedToMethod = False
		If keyword.Contains("goto") Then
			Me.HasGotos = True
		End If
		Return info
	End Function
End Class
