#Region "Imports directives"
Option Strict On
Imports System.Text.RegularExpressions
#End Region

Public NotInheritable Class VBPragmas
	Private Sub New()

	End Sub

	Shared Sub New()
		SetPrefix(DefaultPrefix)
	End Sub

	Public Const DefaultPrefix As String = "'##"
	Private Shared _Disabled As Boolean
	Private Shared _Prefix As String
	''' <summary>
	''' Each match yields one argument and consumes its trailing comma. A quoted value may hold
	''' commas and doubled quotes, and it keeps its quotes. .{0}(?=,) yields an empty argument.
	''' Example: "a,b",,c gives "a,b", then an empty argument, then c.
	''' </summary>
	Private Shared ReadOnly s_argumentsRegex As New Regex("\s*(?<arg>""(""""|[^""])*?""|.{0}(?=,)|.+?)\s*(,|$)")

	''' <summary>
	''' Rebuilt on each SetPrefix call. It is not tied to Prefix, so it keeps the pattern built from
	''' the last prefix passed to SetPrefix.
	''' </summary>
	Private Shared s_pragmaRegex As Regex

#Region "Available pragmas"

	Public Const AddAttribute As String = "addattribute"
	Public Const AddDataFile As String = "adddatafile"
	Public Const AddDisposableType As String = "adddisposabletype"
	Public Const AddImports As String = "addimports"
	Public Const AddLibraryPath As String = "addlibrarypath"
	Public Const AddProjectReference As String = "addprojectreference"
	Public Const AddReference As String = "addreference"
	Public Const AddSourceFile As String = "addsourcefile"
	Public Const ApplyRenameRules As String = "applyrenamerules"
	Public Const ArrayBounds As String = "arraybounds"
	Public Const ArrayRank As String = "arrayrank"
	Public Const AssemblyKeyFile As String = "assemblykeyfile"
	Public Const AssumeType As String = "assumetype"
	Public Const AutoDispose As String = "autodispose"
	Public Const AutoNew As String = "autonew"
	Public Const AutoProperty As String = "autoproperty"
	Public Const BinaryCompatibility As String = "binarycompatibility"
	Public Const BringToFront As String = "bringtofront"
	Public Const ChangeProperty As String = "changeproperty"
	Public Const ChangeType As String = "changetype"
	Public Const ClassRenderMode As String = "classrendermode"
	Public Const ConvertGosubs As String = "convertgosubs"
	Public Const DeclareImplicitVariables As String = "declareimplicitvariables"
	Public Const DefaultMemberSupport As String = "defaultmembersupport"
	Public Const DesignTimeSerialization As String = "designtimeserialization"
	Public Const DisableMessage As String = "disablemessage"
	Public Const DisableMessages As String = "disablemessages"
	Public Const EnableAppFramework As String = "enableappframework"
	Public Const EnableMessage As String = "enablemessage"
	Public Const EnableMessages As String = "enablemessages"
	Public Const ExcludeCurrentFile As String = "excludecurrentfile"
	Public Const FixParamArray As String = "fixparamarray"
	Public Const FixRemarks As String = "fixremarks"
	Public Const FormFont As String = "formfont"
	Public Const GenerateEventDispatchers As String = "generateeventdispatchers"
	Public Const IgnoreMembers As String = "ignoremembers"
	Public Const ImportTypeLib As String = "importtypelib"
	Public Const IndentLevel As String = "indentlevel"
	Public Const InferScalar As String = "inferscalar"
	Public Const InferType As String = "infertype"
	Public Const InsertStatement As String = "insertstatement"
	Public Const KeepObsoleteProperties As String = "keepobsoleteproperties"
	Public Const LateBoundMethods As String = "lateboundmethods"
	Public Const LateBoundProperties As String = "lateboundproperties"
	Public Const LateBoundVariantMembers As String = "lateboundvariantmembers"
	Public Const LogicalOps As String = "logicalops"
	Public Const MarkAsReferenced As String = "markasreferenced"
	Public Const MarkPublicAsReferenced As String = "markpublicasreferenced"
	Public Const MergeIfs As String = "mergeifs"
	Public Const MergeInitialization As String = "mergeinitialization"
	Public Const NetName As String = "netname"
	Public Const Note As String = "note"
	Public Const NullSupport As String = "nullsupport"

	Public Const Option_DisableInitializeOptimization As String = "DisableInitializeOptimization"
	Public Const Option_ExcludeMethodBody As String = "ExcludeMethodBody"
	Public Const Option_FixedStringsAsStructures As String = "FixedStringsAsStructures"
	Public Const Option_InitReturnValue As String = "InitReturnValue"
	Public Const Option_RemarkMethodBody As String = "RemarkMethodBody"
	Public Const Option_VariantContainsArray As String = "VariantContainsArray"

	Public Const OutputMode As String = "outputmode"
	Public Const ParseMode As String = "parsemode"
	Public Const ParseReplace As String = "parsereplace"
	Public Const PostCommand As String = "postcommand"
	Public Const PostInclude As String = "postinclude"
	Public Const PostProcess As String = "postprocess"
	Public Const PreCommand As String = "precommand"
	Public Const PreInclude As String = "preinclude"
	Public Const PreProcess As String = "preprocess"
	Public Const PreservePropertyAssignmentKind As String = "preservepropertyassignmentkind"
	Public Const ProjectKind As String = "projectkind"
	Public Const [Rem] As String = "rem"
	Public Const Remove As String = "remove"
	Public Const RemoveUnreachableCode As String = "removeunreachablecode"
	Public Const RemoveUnusedMembers As String = "removeunusedmembers"
	Public Const ReplaceFont As String = "replacefont"
	Public Const ReplaceFontSize As String = "replacefontsize"
	Public Const ReplaceStatement As String = "replacestatement"
	Public Const ReuseResxFiles As String = "reuseresxfiles"
	Public Const SendToBack As String = "sendtoback"
	Public Const SetLanguage As String = "setlanguage"
	Public Const SetName As String = "setname"
	Public Const SetOption As String = "setoption"
	Public Const SetPragmaPrefix As String = "setpragmaprefix"
	Public Const SetPriority As String = "setpriority"
	Public Const SetScope As String = "setscope"
	Public Const SetStringSize As String = "setstringsize"
	Public Const SetTag As String = "settag"
	Public Const SetType As String = "settype"
	Public Const ShiftIndexes As String = "shiftindexes"
	Public Const ThreadSafe As String = "threadsafe"
	Public Const TranslateEvents As String = "translateevents"
	Public Const TranslateProperties As String = "translateproperties"
	Public Const UseByVal As String = "usebyval"
	Public Const UseNetMethods As String = "usenetmethods"
	Public Const UseSystemString As String = "usesystemstring"
	Public Const UseTryCatch As String = "usetrycatch"
	Public Const VariantConversionSupport As String = "variantconversionsupport"
	Public Const WrapDeclareWithCallbacks As String = "wrapdeclarewithcallbacks"
	Public Const WriteProperty As String = "writeproperty"

#End Region

	''' <summary>
	''' Same literal as the optional scope group in the pattern built by SetPrefix. That group
	''' matches it in any case and fills the "scope" capture.
	''' </summary>
	Public Const ProjectScope As String = "project:"

	Public Shared ReadOnly Property ArgumentsRegex As Regex
		Get
			Return VBPragmas.s_argumentsRegex
		End Get
	End Property

	Public Shared Property Disabled As Boolean
		Get
			Return VBPragmas._Disabled
		End Get
		Set(ByVal value As Boolean)
			VBPragmas._Disabled = value
		End Set
	End Property

	Public Shared ReadOnly Property PragmaRegex As Regex
		Get
			Return VBPragmas.s_pragmaRegex
		End Get
	End Property

	''' <summary>
	''' Setting this directly does not rebuild s_pragmaRegex. It only changes the prefix that
	''' GetPattern puts in front of its alternation.
	''' </summary>
	Public Shared Property Prefix As String
		Get
			Return VBPragmas._Prefix
		End Get
		Set(ByVal value As String)
			VBPragmas._Prefix = value
		End Set
	End Property

	Public Shared Function GetPattern(ByVal ParamArray pragmas() As String) As String
		Dim pattern As String = String.Empty
		For i As Integer = 0 To pragmas.Length - 1
			If pattern.Length > 0 Then
				pattern &= "|"
			End If
			Dim info As VBPragmaInfo = VBPragmaInfo.PragmaDictionary(pragmas(i))
			' Name and Alt are lowercased here. The pattern has no IgnoreCase, so a caller that
			' needs case-insensitive matching must add that option when building the Regex.
			pattern &= (info.Name.ToLower() & "|" & info.Alt.ToLower())
		Next
		' Prefix goes into the pattern unescaped, so any regex metacharacters in it act as pattern
		' syntax.
		Return VBPragmas.Prefix & "\s*(" & pattern & ")"
	End Function

	''' <summary>
	''' Tests the whole line against the pattern built by the last SetPrefix call. Leading
	''' whitespace is allowed, but the prefix must be the first thing after it.
	''' </summary>
	Public Shared Function IsPragma(ByVal text As String) As Boolean
		Dim result As Boolean
		If VBPragmas.Disabled Then
			result = False
		Else
			' Regex.IsMatch throws when text is Nothing.
			result = VBPragmas.s_pragmaRegex.IsMatch(text)
		End If
		Return result
	End Function

	''' <summary>
	''' Updates Prefix and rebuilds s_pragmaRegex together, so both use the same prefix. Calling it
	''' with no argument restores DefaultPrefix.
	''' </summary>
	Public Shared Sub SetPrefix(Optional ByVal newPrefix As String = VBPragmas.DefaultPrefix)
		VBPragmas.Prefix = newPrefix
		' Trace for "  '## project:SetOption x" with the default prefix. The leading spaces and
		' prefix match first, and (?!#) passes. "scope" captures "project:", "name" captures
		' "SetOption" (non-whitespace up to the first space), and "text" captures " x". When
		' nothing follows "project:", the optional scope backs off and "name" takes "project:"
		' instead. newPrefix is concatenated unescaped.
		VBPragmas.s_pragmaRegex = New Regex("^\s*" & newPrefix & "(?!#)\s*(?<scope>project:)?(?<name>\S+)(?<text>.*)", RegexOptions.IgnoreCase)
	End Sub
End Class
