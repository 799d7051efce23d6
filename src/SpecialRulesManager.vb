' Supplies per-symbol and per-type-library adjustments that are applied while type libraries are
' imported and names are mapped. SpecialRuleBase defines each hook with a neutral default (Nothing
' or False), SpecialRules overrides them with fixed cases keyed on GUIDs, library names and type
' names, and SpecialRulesManager runs every registered rule in list order. For most hooks the
' first rule that answers wins, while GetSymbolNetName feeds each rule's result to the next. Rules
' must be added to SpecialRulesManager.SpecialRules before its methods can have any effect.
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' A base class containing unimplemented virtual methods that are
''' implemented in derived classes.
''' </summary>
Public MustInherit Class SpecialRuleBase
    ''' <summary>
    ''' Returning Nothing or False from a hook means the rule has no opinion, so the manager moves
    ''' on to the next rule or falls back to its own default.
    ''' </summary>
    Public Overridable Function GetSymbolNetName(symbol As VBSymbol, netName As String) As String
        Return Nothing
    End Function

    Public Overridable Function GetTypeLibAlternateName(typeLibName As String) As String
        Return Nothing
    End Function

    Public Overridable Function GetTypelibEquivalentAssemblyFilename(
        fileName As String, guid As String, version As String, lcid As String, prj As VBProject) As String
        Return Nothing
    End Function

    Public Overridable Function GetTypelibFileName(
        fileName As String, guid As String, version As String, lcid As String, prj As VBProject) As String
        Return Nothing
    End Function

    Public Overridable Function IsDiscardableTypeLibrary(libName As String, prj As VBProject) As Boolean
        Return False
    End Function

    Public Overridable Function IsKnownPIA(name As String) As Boolean
        Return False
    End Function

    Public Overridable Function ParseTypeInTypeLib(symbol As VBSymbol, ty As Type) As Boolean
        Return False
    End Function

    Public Overridable Function RenameEvent(typeSymb As VBSymbol, methodSymb As VBSymbol, rightName As String) As String
        Return Nothing
    End Function

    Public Overridable Function RenameType(typeName As String) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when a project type in the given namespace satisfies the test: with matchValue
    ''' True, it must be one of typeNames; with matchValue False, it must be absent from them. Types
    ''' outside the namespace are ignored, and an empty ReferencedTypes collection gives False.
    ''' </summary>
    Protected Function AnyTypeIsReferenced(prj As VBProject, matchValue As Boolean, namespac As String,
        ParamArray typeNames As String()) As Boolean
        ' Prepare typeNames
        namespac = namespac.ToLower & "."
        ' Both sides are lowercased so that the Array.IndexOf lookup below ignores case.
        For i As Integer = 0 To typeNames.Length - 1
            typeNames(i) = typeNames(i).ToLower
        Next

        ' Scan all types
        For Each typeName As String In prj.ReferencedTypes.Values
            typeName = typeName.ToLower
            ' The appended dot keeps sibling namespaces apart, so "shdocvw." does not match
            ' "shdocvwctl.webbrowser".
            If typeName.StartsWith(namespac, StringComparison.Ordinal) Then
                Dim index As Integer = Array.IndexOf(typeNames, typeName.Substring(namespac.Length))
                ' With matchValue False and a referenced "comsvcslib.sharedproperty", the index is
                ' -1, so (index >= 0) is False and equals matchValue, and the method returns True.
                If (index >= 0) = matchValue Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

End Class

''' <summary>
''' A class extending SpecialRuleBase with the actual implementation of the virtual methods
''' </summary>
Public Class SpecialRules
    Inherits SpecialRuleBase

    ''' <summary>
    ''' Hands the name back unchanged, and the manager treats that as this rule's answer in its
    ''' chain.
    ''' </summary>
    Public Overrides Function GetSymbolNetName(symbol As VBSymbol, netName As String) As String
        Return netName
    End Function

    Public Overrides Function GetTypeLibAlternateName(typeLibName As String) As String
        ' The comparison is ordinal and case-sensitive, so only this exact casing of the prefix is
        ' shortened.
        If typeLibName.StartsWith("Microsoft.SqlServer.msxml6_interop", StringComparison.Ordinal) Then
            Return "msxml6_interop"
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Function GetTypelibEquivalentAssemblyFilename(
        fileName As String, guid As String, version As String, lcid As String, prj As VBProject) As String
        ' Replacement DLLs are looked for only in the folder of the running assembly.
        Dim executionPath As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        If IsAnyOf(guid, "00025E04-0000-0000-C000-000000000046", "00025E01-0000-0000-C000-000000000046") Then
            ' If DAO.DLL is deployed, we use it instead of generating an interop assembly for DAO
            Dim dao360File As String = Path.Combine(executionPath, "DAO.DLL")
            ' When the file is absent, control falls through to Nothing and the caller handles the
            ' typelib as usual.
            If IO.File.Exists(dao360File) Then
                Return dao360File
            End If
        ElseIf IsAnyOf(guid, "EE008642-64A8-11CE-920F-08002B369A33") Then
            ' If RDO.DLL is deployed, we use it instead of generating an Interop.RDO.dll
            Dim rdoLibFile As String = Path.Combine(executionPath, "RDO.DLL")
            If File.Exists(rdoLibFile) Then
                Return rdoLibFile
            End If
        End If
        Return Nothing
    End Function

    Public Overrides Function GetTypelibFileName(
        fileName As String, guid As String, version As String, lcid As String, prj As VBProject) As String
        ' Possibly replace the filename of a typelib (used to force a different DLL)
        If IsAnyOf(guid, "EAB22AC0-30C1-11CF-A7EB-0000C05BAE0B") Then
            ' The path is built under the system folder without checking that the file exists.
            Return ParseHelpers.CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.System), "shdocvw.dll")
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Function IsDiscardableTypeLibrary(libName As String, prj As VBProject) As Boolean
        ' Any library listed here can be discarded even if no type is actually used
        If IsAnyOf(libName, "MSDataReportLib", "DHTMLPAGELIB", "Extensibility", "WebClassLibrary") Then
            Return True
        End If

        ' For these two libraries the answer depends on which of the library's types the project
        ' references.
        If EqualStrings(libName, "SHDocVw") Then
            ' Discard SHDocVw lib unless one of the actually used classes is referenced
            Return Not AnyTypeIsReferenced(prj, True, "SHDocVw",
                                  "InternetExplorer", "ShellNameSpace", "ShellShellNameSpace", "ShellUIHelper", "ShellWindows")

        ElseIf EqualStrings(libName, "COMSVCSLib") Then
            ' Discard ComsvcsLib unless a class other than those listed here is referenced
            Return Not AnyTypeIsReferenced(prj, False, "COMSVCSLib",
                                  "ContextInfo", "ObjectContext", "SecurityProperty", "IMTxAS")
        End If

        Return False
    End Function

    Public Overrides Function IsKnownPIA(name As String) As Boolean
        ' Each prefix is matched case-insensitively; only the Office prefix needs its trailing
        ' dot, so "microsoft.office.interopx" is not accepted.
        Return name.StartsWith("microsoft.stdformat", StringComparison.OrdinalIgnoreCase) OrElse
            name.StartsWith("microsoft.mshtml", StringComparison.OrdinalIgnoreCase) OrElse
            name.StartsWith("microsoft.sqlserver", StringComparison.OrdinalIgnoreCase) OrElse
            name.StartsWith("microsoft.office.interop.", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Overrides Function ParseTypeInTypeLib(symbol As VBSymbol, ty As Type) As Boolean
        If ty.FullName IsNot Nothing Then
            ' The field check keeps the constant from being added twice when the library already
            ' defines it.
            If EqualStrings(ty.FullName, "ADODB.DataTypeEnum") AndAlso ty.GetField("adDBFileTime") Is Nothing Then
                ' Add missing constant in ADODB.DataTypeEnum
                Dim adDBFileTime As New VBSymbol("adDBFileTime", Nothing, symbol, SymbolKind.EnumItem)
                adDBFileTime.NetType = Types.Short
                adDBFileTime.Value = 135 ' 0x0087
                adDBFileTime.SetModifiers(SymbolModifiers.External)
                symbol.Symbols.Add(adDBFileTime)
                Return True
            ElseIf EqualStrings(ty.FullName, "ADODB.PositionEnum_Param") Then
                ' Remove undocumented enum from type library
                symbol.Symbols.Clear()
                Return True
            ElseIf ty.FullName.StartsWith("mshtml.", StringComparison.Ordinal) AndAlso ty.Name.EndsWith("Class", StringComparison.Ordinal) Then
                For Each sym As VBSymbol In symbol.Symbols
                    ' Make sure no HtmlWindow events have an underscore
                    If sym.Kind = SymbolKind.Event Then
                        ' The greedy pattern removes everything up to the last "Events", optional
                        ' digit and "_Event_", so "HTMLWindowEvents2_Event_onload" becomes
                        ' "onload".
                        sym.Name = Regex.Replace(sym.Name, "^.+Events\d?_Event_", String.Empty, RegexOptions.IgnoreCase)
                    End If
                Next
                Return True
            End If
        End If
        Return False
    End Function

    Public Overrides Function RenameEvent(typeSymb As VBSymbol, methodSymb As VBSymbol, rightName As String) As String
        ' A one-parameter FileDownload handler on this control becomes "FileDownload2"; handlers
        ' with any other parameter count keep their name.
        If typeSymb.FullName = "SHDocVwCtl.WebBrowser" AndAlso EqualStrings(rightName, "FileDownload") AndAlso methodSymb.Parameters.Count = 1 Then
            ' Overload assignments should be an exact match to work. The event FileDownload(Cancel As Boolean) is
            ' replaced with FileDownload2(Cancel As Boolean, Url As String) when necessary. 
            Return rightName & "2"
        ElseIf typeSymb.FullName.StartsWith("mshtml.", StringComparison.Ordinal) AndAlso methodSymb.IsFunction Then
            ' If the type defines an event with this name, keep the name as it is
            Dim eventSymbol As VBSymbol = typeSymb.Symbols.Item(rightName)
            ' Returning the name unchanged is still a non-Nothing answer, so the manager stops and
            ' no later rule can rename this event.
            If eventSymbol IsNot Nothing AndAlso eventSymbol.Kind = SymbolKind.Event Then
                Return rightName
            End If
        End If
        Return Nothing
    End Function

    Public Overrides Function RenameType(typeName As String) As String
        ' "ADODB.Recordset20" maps to "ADODB.Recordset", while "ADODB.Recordset" itself does not
        ' match because \d+ needs at least one digit.
        If Regex.IsMatch(typeName, "^ADODB\.Recordset\d+$", RegexOptions.IgnoreCase) Then
            ' Map all inexact interop version to the current type in the PIA
            Return "ADODB.Recordset"
        ElseIf Regex.IsMatch(typeName, "^ADODB\.PositionEnum_Param", RegexOptions.IgnoreCase) Then
            Return "ADODB.PositionEnum"
        End If
        Return Nothing
    End Function

End Class

''' <summary>
''' Execute all methods defined in the specific rule objects defined in the SpecialRule list.
''' </summary>
Public Class SpecialRulesManager
    ''' <summary>
    ''' Shared and initially empty, so rules apply only after callers add them, and their list order
    ''' decides which rule answers first.
    ''' </summary>
    Public Shared SpecialRules As New List(Of SpecialRuleBase)

    Public Shared Function GetSymbolNetName(symbol As VBSymbol, netName As String) As String
        For Each rule As SpecialRuleBase In SpecialRules
            Dim ret As String = rule.GetSymbolNetName(symbol, netName)
            If ret IsNot Nothing Then
                ' Each rule receives the name produced by the rules before it, so the result is
                ' the last non-Nothing answer in the chain.
                netName = ret
            End If
        Next
        Return netName
    End Function

    Public Shared Function GetTypeLibAlternateName(typeLibName As String) As String
        ' The first rule returning a non-Nothing alternate name wins, and later rules are not
        ' consulted.
        For Each rule As SpecialRuleBase In SpecialRules
            Dim ret As String = rule.GetTypeLibAlternateName(typeLibName)
            If ret IsNot Nothing Then
                Return ret
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function GetTypelibEquivalentAssemblyFilename(
        fileName As String, guid As String, version As String, lcid As String, prj As VBProject) As String
        For Each rule As SpecialRuleBase In SpecialRules
            Dim ret As String = rule.GetTypelibEquivalentAssemblyFilename(fileName, guid, version, lcid, prj)
            ' A non-Nothing path from an earlier rule hides any answer from later rules.
            If ret IsNot Nothing Then
                Return ret
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function GetTypelibFileName(
        fileName As String, guid As String, version As String, lcid As String, prj As VBProject) As String
        ' Possibly replace the filename of a typelib (used to force a different DLL)
        For Each rule As SpecialRuleBase In SpecialRules
            Dim ret As String = rule.GetTypelibFileName(fileName, guid, version, lcid, prj)
            If ret IsNot Nothing Then
                Return ret
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function IsDiscardableTypeLibrary(libName As String, prj As VBProject) As Boolean
        For Each rule As SpecialRuleBase In SpecialRules
            ' A library is discardable as soon as any one rule says so.
            If rule.IsDiscardableTypeLibrary(libName, prj) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Shared Function IsKnownPIA(name As String) As Boolean
        ' Any stops at the first rule that returns True.
        Return SpecialRules.Any(Function(rule) rule.IsKnownPIA(name))
    End Function

    Public Shared Function ParseTypeInTypeLib(symbol As VBSymbol, ty As Type) As Boolean
        ' Any also short-circuits here, so once a rule reports that it handled the type, later
        ' rules never get to modify the symbol.
        Return SpecialRules.Any(Function(rule) rule.ParseTypeInTypeLib(symbol, ty))
    End Function

    Public Shared Function RenameEvent(typeSymb As VBSymbol, methodSymb As VBSymbol, rightName As String) As String
        ' Without a type symbol no rule is called and the method returns Nothing.
        If typeSymb IsNot Nothing Then
            For Each rule As SpecialRuleBase In SpecialRules
                Dim newEventName As String = rule.RenameEvent(typeSymb, methodSymb, rightName)
                If newEventName IsNot Nothing Then
                    Return newEventName
                End If
            Next
        End If
        Return Nothing
    End Function

    Public Shared Function RenameType(typeName As String) As String
        For Each rule As SpecialRuleBase In SpecialRules
            Dim ret As String = rule.RenameType(typeName)
            If ret IsNot Nothing Then
                Return ret
            End If
        Next
        ' When no rule renames the type, the original name is returned, so callers always get a
        ' usable name.
        Return typeName
    End Function

End Class
