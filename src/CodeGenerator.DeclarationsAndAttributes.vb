' Generates Visual Basic .NET source text for a converted project item: a DataEnvironment class
' body, Declare statements with their overloads and callback wrappers, event delegate and
' dispatcher classes, member attributes (description, DispId, EditorBrowsable), the file header
' with Option and Imports lines, Variant parameter set-up code, and Implements/Handles clauses.
' Some methods write straight to the output through EmitCode, while others build text with
' FormatCode or AppendCode and return it for the caller to place. All of them read the current
' _projectItem and _project. GenerateImplementsText also appends to the shared _interfaceCode
' buffer, and GenerateFixOptionalParameter may set _methodExitCode, so their effects go beyond the
' text they return. Templates use §n and §t for line breaks and tabs, and §0, §1 and so on for the
' arguments in order.
Imports System.Text.RegularExpressions
Imports VB6 = VBLibrary.VB6
Imports Path = System.IO.Path
Imports System.Runtime.InteropServices

Imports VBLibrary
Imports VBLibrary.BasicTypes
Imports VBLibrary.ParseHelpers
Imports System.Text
Imports System.Drawing

Imports VBUtils.SymbolCollectionExtensions
Imports VBMigration.Types


Partial Public Class CodeGenerator

    ''' <summary>
    ''' Writes the generated region of a DataEnvironment class: a shared DefInstance, public
    ''' Connection and Recordset fields, private Command fields, a constructor that builds them all,
    ''' and one public method per command. Field lines are emitted while the components are scanned.
    ''' Constructor lines and command methods are buffered in StringBuilders and flushed after the
    ''' loop.
    ''' </summary>
    Private Sub GenerateDataEnvironmentHeader()
        ' The prefix goes in front of the Connection, Command and Recordset type names, giving for
        ' example "ADODB.Connection" or "ADOLibrary.ADOConnection".
        Dim adoTypePrefix As String = If(TranslateHelpers.UsesADOLibrary(), "ADOLibrary.ADO", "ADODB.")

        ' DefInstance creates the instance on its first read and returns that same object on every
        ' later read.
        EmitCode("#Region ""DefInstance""§n§n" &
                 "§tPrivate Shared m_DefInstance As §0§n§n" &
                 "§tPublic Shared ReadOnly Property DefInstance() As §0§n" &
                 "§t§tGet§n" &
                 "§t§t§tIf m_DefInstance Is Nothing Then m_DefInstance = New §0()§n" &
                 "§t§t§tReturn m_DefInstance§n" &
                 "§t§tEnd Get§n" &
                 "§tEnd Property§n§n" &
                 "#End Region§n",
                 _projectItem.Component.NetName)
        ' First pass: any property whose text starts with a backspace or tab character is treated
        ' as binary data and rewritten from the item's resource bytes. This happens before any
        ' property is read in the second pass.
        For Each comp As VBComponent In _projectItem.Component.Components
            Dim replaceableProperties = New StringDictionary(Of String)
            For Each propKV In comp.Properties
                If propKV.Value IsNot Nothing Then
                    Dim propVal = propKV.Value.ToString
                    If propVal.StartsWithChar(ControlChars.Back) OrElse
                       propVal.StartsWithChar(ControlChars.Tab) Then

                        Dim propName = propKV.Key
                        ' Keys are gathered into a separate dictionary first, so the replacement
                        ' calls do not run while comp.Properties is being enumerated. The .NET
                        ' name passed on is the same as the VB6 name.
                        replaceableProperties.Add(propName, propName)
                    End If
                End If
            Next

            For Each replaceableProp In replaceableProperties
                Dim propName = replaceableProp.Key
                Dim netPropName = replaceableProp.Value
                If Not ResourceUtils.ReplaceBinaryProperty(comp, propName, _projectItem.ResourceFileBytes, , netPropName) AndAlso ConditionalBreak(1) Then
                    Stop
                End If
            Next
        Next

        ' privateVars collects the Command fields, publicInitVars the body of Sub New, and
        ' commandMethods the public Sub for each command. They are flushed in that order after the
        ' loop.
        Dim privateVars As StringBuilder = New StringBuilder,
            publicInitVars As StringBuilder = New StringBuilder,
            commandMethods As StringBuilder = New StringBuilder

        EmitCode("§n#Region ""Public Connection and Recordset variables""§n§n")

        AppendCode(privateVars, "§n' Private Command variables§n")
        AppendCode(commandMethods, "§n' public Command methods§n§n")

        ' Second pass over the same children. A Connection produces a WithEvents field, emitted at
        ' once, plus a CreateConnection call in the constructor. A "Recordset" component is a
        ' command and produces everything else below.
        For Each component As VBComponent In _projectItem.Component.Components
            Dim componentName = component.Name
            If component.TypeName = "Connection" Then
                EmitCode("Public WithEvents §0 As §1Connection§n",
                         componentName, adoTypePrefix)
                AppendCode(publicInitVars, "§t' The §0 connection§n", componentName)
                ' Example: a connection named Con1 with ConnectionSource "DSN=x" yields `Con1 =
                ' CreateConnection("Con1", "DSN=x")`. A missing ConnectionSource gives an empty
                ' quoted string.
                AppendCode(publicInitVars, "§t§0 = CreateConnection(§1, §2)§n", componentName,
                           componentName.EmbedInQuotes(), component.GetPropertyValue(Of String)("ConnectionSource", String.Empty).EmbedInQuotes())
            ElseIf component.TypeName = "Recordset" Then
                Dim returnsRecordset = component.GetPropertyValue("IsRSReturning", False)
                ' paramList collects the stored default values of the input parameters. It is used
                ' at the end to emit a parameterless overload.
                Dim paramList As String = String.Empty

                AppendCode(privateVars, "Private m_§0 As §1Command§n", componentName, adoTypePrefix)
                AppendCode(publicInitVars, "§t' The §0 command§n", componentName)
                ' When a property is absent, the defaults are CommandType 4, CommandTimeout -1 and
                ' Prepared False. The values are written as literals into the CreateCommand call.
                AppendCode(publicInitVars, "§tm_§0 = CreateCommand(§1, §2, §3, §4, §5)§n", componentName,
                           componentName.EmbedInQuotes(),
                           component.GetPropertyValue(Of String)("CommandText", String.Empty).EmbedInQuotes(),
                           component.GetPropertyValue("CommandType", 4),
                           component.GetPropertyValue("CommandTimeout", -1),
                           component.GetPropertyValue("Prepared", False))
                ' callParams starts as the command symbol's parameters. Return-value parameters
                ' are removed so the generated method only takes arguments the caller supplies.
                ' idx counts the Parameter children kept so far, so RemoveAt hits the right symbol
                ' only when the symbol list follows the same order as the Parameter children.
                Dim callParams = New VBSymbolCollection()
                callParams.AddRange(component.Symbol.Parameters)
                Dim idx = 0
                ' Example: for children P0 (input), P1 (Direction 4) and P2 (input), symbol index
                ' 1 is removed on the second step. P0 and P2 remain, and idx ends at 2.
                For Each parameter In component.Components
                    If parameter.TypeName = "Parameter" Then
                        ' 4 = return value parameter
                        If parameter.GetPropertyValue("Direction", -1) = 4 Then
                            callParams.RemoveAt(idx)
                        Else
                            idx += 1
                        End If
                    End If
                Next
                ' "@" characters are removed because they are not valid in VB identifiers. The
                ' same removal is applied to the value assignments below, so the argument names
                ' match.
                AppendCode(commandMethods, "Public Sub §0(§1)§n",
                           componentName, ConvertSymbolList(callParams, String.Empty).Replace("@"c, String.Empty))

                ' Every Parameter child, including a return value, gets a CreateParameter call in
                ' the constructor, placed after its command's CreateCommand line. Only non-return
                ' parameters get a value assignment in the command method.
                For Each parameter In component.Components
                    If parameter.TypeName = "Parameter" Then
                        Dim paramName = parameter.GetPropertyValue("RealName", String.Empty)
                        ' UserName falls back to RealName. Both the Parameters key and the method
                        ' argument name are derived from it.
                        Dim userName = parameter.GetPropertyValue("UserName", paramName)
                        Dim paramDir = parameter.GetPropertyValue("Direction", -1)
                        AppendCode(publicInitVars, "§tCreateParameter(m_§0, §1, §2, §3, §4, §5, §6)§n",
                                   componentName,
                                   userName.EmbedInQuotes(),
                                   parameter.GetPropertyValue("DataType", -1),
                                   paramDir,
                                   parameter.GetPropertyValue("Size", -1),
                                   parameter.GetPropertyValue("Precision", -1),
                                   parameter.GetPropertyValue("Scale", -1))

                        If paramDir <> 4 Then
                            ' The collection key keeps the name as written, while the right side
                            ' is the renamed, "@"-free argument, e.g.
                            ' `m_Cmd.Parameters("@Id").Value = Id`.
                            AppendCode(commandMethods, "§tm_§0.Parameters(§1).Value = §2§n",
                                       componentName, userName.EmbedInQuotes(), userName.RenameIfReserved().Replace("@"c, String.Empty))


                            ' ParamValue holds the design-time value. HostType defaults to 8 when
                            ' absent, and HostDataTypeToVB6DataType decides whether the value must
                            ' be quoted.
                            Dim val = parameter.GetPropertyValue("ParamValue", String.Empty)
                            Dim valHostType = parameter.GetPropertyValue("HostType", 8)

                            ' Example: the values "abc" (String host type), "" (numeric) and "5"
                            ' become a quoted "abc", 0 and 5, so paramList reads `"abc", 0, 5`.
                            If HostDataTypeToVB6DataType(valHostType) = "String" Then
                                val = val.EmbedInQuotes()
                            ElseIf val.Length = 0 Then
                                val = "0"
                            End If

                            If paramList.Length > 0 Then paramList &= ", "
                            paramList &= val
                        End If
                    End If
                Next

                ' A command that returns rows also gets a public WithEvents Recordset named rs
                ' plus the command name. Its CreateRecordset call follows the command's parameters
                ' in the constructor. CommandCursorLocation defaults to 3 and the other settings
                ' to -1.
                If returnsRecordset Then
                    ' Adiciona um objeto RecordSet, corresponde ao Command
                    EmitCode("Public WithEvents rs§0 As §1Recordset§n", componentName, adoTypePrefix)
                    AppendCode(publicInitVars, "§trs§0 = CreateRecordset(§1, m_§0, §2, §3, §4, §5)§n",
                               componentName, componentName.EmbedInQuotes(),
                               component.GetPropertyValue("CommandCursorLocation", 3),
                               component.GetPropertyValue("Locktype", -1),
                               component.GetPropertyValue("MaxRecords", -1),
                               component.GetPropertyValue("CacheSize", -1))
                End If

                ' The connection name is written without quotes, so the generated ExecuteCommand
                ' call refers to the Connection field of that name.
                Dim connectionName As String = component.GetPropertyValue("ActiveConnectionName", String.Empty)

                If Not returnsRecordset Then
                    ' A row-returning command also passes its rs field to ExecuteCommand.
                    AppendCode(commandMethods, "§tExecuteCommand(m_§0, §1)§n", componentName, connectionName)
                Else
                    AppendCode(commandMethods, "§tExecuteCommand(m_§0, §1, rs§0)§n", componentName, connectionName)
                End If
                AppendCode(commandMethods, "End Sub§n§n")

                ' When at least one input parameter exists, a parameterless overload is added that
                ' calls the full method with the stored values, e.g. `Public Sub Cmd1()` calling
                ' `Cmd1("abc", 0)`.
                If paramList.Length > 0 Then
                    AppendCode(commandMethods, "Public Sub §0()§n§t§0(§1)§nEnd Sub§n§n", componentName, paramList)
                End If
            End If
        Next

        ' This order fixes the class layout: connection and recordset fields (already emitted),
        ' then Command fields, Sub New, and the command methods, all inside the region opened
        ' above.
        EmitCode(privateVars.ToString())

        EmitCode("§nPublic Sub New()§n")
        EmitCode(publicInitVars.ToString())
        ' A user DataEnvironment_Initialize handler is called from the constructor under its
        ' suffixed name. It runs after every connection, command and recordset has been created.
        If _projectItem.IsMethodDefined("DataEnvironment_Initialize") Then
            EmitCode("§tDataEnvironment_Initialize_VB6()§n")

        End If
        EmitCode("End Sub§n§n")
        EmitCode(commandMethods.ToString())
        EmitCode("§n#End Region§n§n")
    End Sub


    ''' <summary>
    ''' Returns the .NET text for a Declare statement: the base declaration, with type characters
    ''' stripped and parameters converted, followed by one declaration for each recorded overload of
    ''' the same name. An overload may also get a private renamed Declare plus a public wrapper that
    ''' keeps delegate arguments alive. A declaration that is unused under a migration mode is
    ''' returned only in ignored form.
    ''' </summary>
    Private Function GenerateDeclare(statement As VBStatement) As String
        Dim result As String

        Dim declareSymbol = statement.Symbols.Item(0)
        Dim libName As String = declareSymbol.Value.ToString()

        Dim libAlias As String = Nothing
        Dim aliasName As String = declareSymbol.GetAliasName(libAlias)

        ' Only one warning is raised, checked in this order: an alias name, then a library alias,
        ' then a Declare into MSVBVM60 or MSVBVM50.
        If Not String.IsNullOrEmpty(aliasName) Then
            AppendWarning(VB6WarningID.DeclareStatementIsNoLongerSupported, declareSymbol.Name, aliasName)
        ElseIf Not String.IsNullOrEmpty(libAlias) Then
            AppendWarning(VB6WarningID.QuotedDeclareAliasChanges, declareSymbol.Name, libAlias)
        ElseIf StartsWithAnyOf(libName, "MSVBVM60", "MSVBVM50") Then
            AppendWarning(VB6WarningID.DeclareToVBRuntimeIsNotSupported)
        End If

        ' Appending "(" makes IndexOf return the full length when the text has no parenthesis. For
        ' example, `Declare Sub Sleep Lib "k" (ByVal n As Long)` is cut just before "(", while a
        ' Declare with no "(" is kept whole.
        Dim declLen = (statement.CodeText & "(").IndexOf("("c)
        ' The lookbehind removes the type characters % & ! # $ @ only where no double quote
        ' appears earlier in the text. So `Function GetTick& Lib "k"` loses its "&", but
        ' characters inside or after the library string are kept.
        Dim codeText As String = Regex.Replace(TranslateHelpers.DropLineContinuationChars(statement.CodeText.Substring(0, declLen)),
                                               "(?<!"".*)[%&!#$@]", String.Empty)

        Dim optAs As String = String.Empty
        ' Only functions get an As clause, converted from the symbol's own type.
        If declareSymbol.IsFunction() Then
            optAs = " As " & ConvertSymbolType(declareSymbol, False, False, False)
        End If

        Dim newDeclaration As String
        ' A parameter declared As Any has no single .NET signature, so the original one-line text
        ' is kept and marked as ignored.
        If Not declareSymbol.HasAsAnyParameters Then
            newDeclaration = FormatCode("§0(§1)§2§n",
                                        codeText, ConvertSymbolList(declareSymbol.Parameters, Nothing), optAs)
        Else
            newDeclaration = PrefixIgnored(FormatCode("§0§n",
                                                      statement.CodeTextSingleLine),
                                           True, False)
        End If

        ' GetUnusedMemberWarning reports through migMode how an unused declaration is treated. Any
        ' mode other than Off turns the whole result into ignored code and skips the overloads.
        Dim migMode = MigrationMode.Off
        Dim warningText As String = String.Empty
        GetUnusedMemberWarning(declareSymbol, warningText, True, migMode)
        If migMode <> MigrationMode.Off Then
            result = PrefixIgnored(newDeclaration, True, False)
        Else
            ' Overloads are keyed by lower-cased name, so the lookup ignores the casing used in
            ' this statement.
            Dim key As String = declareSymbol.Name.ToLower()
            If _projectItem.DeclareOverloads.ContainsKey(key) Then
                ' The whole-word, case-insensitive match finds the declared name inside codeText.
                ' Each overload then puts its own name at that same position.
                Dim matchOffset = Regex.Match(codeText, "\b" & declareSymbol.Name & "\b", RegexOptions.IgnoreCase)

                For Each fixedParamDeclareSymbol In _projectItem.DeclareOverloads.Item(key)
                    Dim newNameDecl = codeText.Substring(0, matchOffset.Index) & fixedParamDeclareSymbol.Name & codeText.Substring(matchOffset.Index + matchOffset.Length)
                    ' An overload with a different name and no Alias gets an Alias with the
                    ' original name. This keeps it bound to the same DLL entry point.
                    If Not newNameDecl.ToLower().Contains(" alias ") AndAlso
                        Not EqualStrings(declareSymbol.Name, fixedParamDeclareSymbol.Name) Then

                        newNameDecl &= FormatCode(" Alias ""§0""", declareSymbol.Name)
                    End If

                    ' The overload's converted parameters follow. Any fixed-length string type,
                    ' with or without a numeric suffix, is rewritten to plain String.
                    Dim methodDeclare As String = Regex.Replace(
                        FormatCode(newNameDecl & "(§0)§1§n",
                                   ConvertSymbolList(fixedParamDeclareSymbol.Parameters, Nothing), optAs),
                                   "\bAs\s+" & Types.VB6FixedString.Name & "(_\d+)?\b", "As String", RegexOptions.IgnoreCase)
                    ' An overload whose text is already in the output is skipped, so the same
                    ' declaration is never emitted twice.
                    If newDeclaration.Contains(methodDeclare) Then Continue For
                    Dim preExtraCode As String = String.Empty
                    If fixedParamDeclareSymbol.TestModifiers(SymbolModifiers.CanContainObject) AndAlso
                       declareSymbol.GetBooleanPragma("wrapdeclarewithcallbacks", False) Then
                        'Keep delegates passed to unmanaged code alive so they aren't garbage collected between callbacks
                        preExtraCode = FormatCode("§n' This wrapper method ensures that delegate values are kept alive between calls.§n") &
                                         Regex.Replace(methodDeclare, "\b(Declare\s+|Lib "".+?""\s*|Alias "".+?""\s*)", String.Empty, RegexOptions.IgnoreCase)
                        ' At this point preExtraCode holds the wrapper header: the declaration
                        ' with Declare, Lib "..." and Alias "..." removed. It reads as an ordinary
                        ' Sub or Function with the overload's name and parameters.
                        Dim argsOnly As String = String.Empty
                        For Each parameter In fixedParamDeclareSymbol.Parameters
                            argsOnly &= (If(argsOnly.Length > 0, ", ", String.Empty)) & parameter.Name
                            ' Every parameter is forwarded by name. A parameter whose type is one
                            ' of the project's delegate types is first added to KeepAliveObjects6.
                            If _projectItem.DelegateMethods.Contains(parameter.TypeSymbol) Then
                                preExtraCode &= FormatCode("§tKeepAliveObjects6.Add(§0)§n", parameter.Name)
                            End If
                        Next

                        ' Example: a Function Foo(a, cb) whose cb is a delegate type gets the body
                        ' `KeepAliveObjects6.Add(cb)` and `Return Foo_Private(a, cb)`, closed by
                        ' `End Function`. A Sub omits Return.
                        preExtraCode &= FormatCode("§t§0§1_Private(§2)§nEnd §3§n§n",
                                                  If(fixedParamDeclareSymbol.Kind = SymbolKind.Function, "Return ", String.Empty),
                                                  fixedParamDeclareSymbol.Name,
                                                  argsOnly,
                                                  fixedParamDeclareSymbol.Kind.ToString())

                        ' The Declare itself is renamed to Name_Private. Any access keyword before
                        ' Declare is stripped and Private is prepended, so callers see only the
                        ' wrapper.
                        methodDeclare = Regex.Replace(methodDeclare, "\b" & fixedParamDeclareSymbol.Name & "\b\s+Lib", fixedParamDeclareSymbol.Name & "_Private Lib", RegexOptions.IgnoreCase)
                        methodDeclare = "Private " & Regex.Replace(methodDeclare, "\b(Public|Friend|Private)\b(?=.+\bDeclare\b)", String.Empty, RegexOptions.IgnoreCase)
                        ' Without an Alias, the renamed Declare would bind to the Name_Private
                        ' entry point. An Alias with the overload's name is therefore inserted
                        ' ahead of the character that precedes the opening parenthesis.
                        If Not Regex.IsMatch(methodDeclare, "\bAlias\s+""", RegexOptions.IgnoreCase) Then
                            Dim aliasIdx = methodDeclare.IndexOf("("c)
                            If aliasIdx > 0 Then
                                methodDeclare = methodDeclare.Insert(aliasIdx - 1, FormatCode(" Alias ""§0"" ", fixedParamDeclareSymbol.Name))
                            End If
                        End If
                    End If

                    ' Each overload Declare is appended after the base declaration, followed by
                    ' its wrapper when one was built.
                    newDeclaration &= methodDeclare & preExtraCode
                Next
            End If

            ' In the final text, System.Drawing.Color parameters and results are declared as
            ' Integer.
            result = newDeclaration.Replace(" As System.Drawing.Color", " As Integer")
        End If
        Return result
    End Function


    ''' <summary>
    ''' Returns a delegate plus an EventDispatcher class for one event signature. Dispatch unpacks
    ''' an Object array into typed locals, invokes either the plain delegate or the indexed
    ''' ArrayEventHandler, and writes ByRef values back into the array. EventHandler and Raise pack
    ''' their arguments into an array, dispatch it, and copy ByRef values back into their own
    ''' parameters.
    ''' </summary>
    Public Function GenerateDelegateAndDispatcher(ByVal delegateName As String, ByVal eventParams As VBSymbolCollection) As String
        Dim declParams As String = String.Empty, delegateParams As String = String.Empty,
             argsAsDim As String = String.Empty, argsAfter As String = String.Empty, byRefAfter As String = String.Empty,
             delim As String = String.Empty

        For idx = 0 To eventParams.Count - 1
            Dim eventParam = eventParams.Item(idx)
            Dim paramName As String = eventParam.NetName()
            ' ConvertSymbol receives the current delimiter, so from the second parameter on
            ' paramNameType already starts with ", ". This lets delegateParams be concatenated
            ' directly.
            Dim paramNameType = ConvertSymbol(eventParam, delim)

            declParams &= delim & paramName
            delegateParams &= paramNameType
            delim = ", "

            ' The type is whatever follows " As " up to the next comma. Object values are used as
            ' they are; any other type is converted with CType.
            Dim shortParamType As String = Regex.Match(paramNameType, " As (?<type>[^,]+)").Groups("type").Value()
            Dim paramDirect As String = FormatCode("args_(§0)", idx)
            If shortParamType <> "Object" Then paramDirect = FormatCode("CType(§0, §1)", paramDirect, shortParamType)
            ' Example: for (ByVal X As Integer, Y As String) this yields `Dim X As Integer =
            ' CType(args_(0), Integer)` and `Dim Y As String = CType(args_(1), String)`.
            argsAsDim &= FormatCode("§t§tDim §0 As §1 = §2§n", paramName, shortParamType, paramDirect)

            ' Any parameter not marked ByVal is treated as ByRef. argsAfter reads the value back
            ' from args_ into the parameter after dispatch, and byRefAfter stores the handler's
            ' local into args_ after invocation. In the example, only Y gets both lines.
            If Not eventParam.TestModifiers(SymbolModifiers.ByVal) Then
                argsAfter &= FormatCode("§t§t§0 = §1§n", paramName, paramDirect)
                byRefAfter &= FormatCode("§t§targs_(§0) = §1§n", idx, paramName)
            End If
        Next


        Dim events As StringBuilder = New StringBuilder
        ' The region title drops "EventHandler" from the delegate name. The class name replaces it
        ' with "EventDispatcher", so ClickEventHandler becomes ClickEventDispatcher.
        AppendCode(events, "§n§n#Region ""Delegate e dispatcher para §0""§n§n",
             delegateName.Replace("EventHandler", String.Empty))

        AppendCode(events, "Public Delegate Sub §0(§1)§n§n", delegateName, delegateParams)
        AppendCode(events, "Public Class §0§n" &
                           "§tInherits §1§n§n", delegateName.Replace("EventHandler", "EventDispatcher"), Types.VB6EventDispatcherBase.Name)

        ' An event with no parameters leaves no ", " after the leading parameter.
        Dim moreParams As String = If(delegateParams.Length > 0, ", " & delegateParams, String.Empty)
        ' ArrayEventHandler takes the same parameters as the delegate, preceded by the control
        ' array index.
        AppendCode(events, "§tDelegate Sub ArrayEventHandler(ByRef index_ As Short§0)§n§n", moreParams)
        AppendCode(events, "§tPublic Overrides Sub Dispatch(handler_ As [Delegate], index_ As Short, ParamArray args_ As Object())§n")
        AppendCode(events, argsAsDim)
        ' A negative index selects the plain delegate. Zero or more passes the index to the array
        ' handler.
        AppendCode(events, "§t§tIf index_ < 0 Then§n")
        AppendCode(events, "§t§t§tDirectCast(handler_, §0).Invoke(§1)§n" &
                           "§t§tElse§n", delegateName, declParams)
        AppendCode(events, "§t§t§tDirectCast(handler_, ArrayEventHandler).Invoke(index_§0)§n" &
                           "§t§tEnd If§n", If(declParams.Length > 0, ", " & declParams, String.Empty))
        ' The write-back runs after either Invoke, so the caller of Dispatch sees ByRef changes in
        ' args_.
        AppendCode(events, byRefAfter)

        AppendCode(events, "§tEnd Sub§n§n")


        ' EventHandler matches the delegate signature. It forwards the packed array through
        ' Interceptor.DispatchEvent, then copies ByRef values back.
        AppendCode(events, "§tPublic Sub EventHandler(§0)§n", delegateParams)
        AppendCode(events, "§t§tDim args_ = New Object() {§0}§n", declParams)
        AppendCode(events, "§t§tInterceptor.DispatchEvent(args_)§n")
        AppendCode(events, argsAfter)
        AppendCode(events, "§tEnd Sub§n§n")

        ' Raise is a shared entry point that raises an event on a component by name. It packs the
        ' same array and passes it to DispatchEvent on the VB6Utils type.
        AppendCode(events, "§tPublic Shared Sub Raise(sender As §0, eventName As String§1)§n", Types.IVB6Component.Name, moreParams)
        AppendCode(events, "§t§tDim args_ = New Object() {§0}§n", declParams)
        AppendCode(events, "§t§t§0.DispatchEvent(sender, eventName, args_)§n", Types.VB6Utils.Name)
        AppendCode(events, argsAfter)
        AppendCode(events, "§tEnd Sub§n§n")

        AppendCode(events, "End Class§n§n" &
                 "#End Region§n")

        Return events.ToString()
    End Function

    ''' <summary>
    ''' Returns an XML summary built from the VB_Description attribute of the member, or of the item
    ''' itself when memberName is empty. User controls also get a Description attribute. When no
    ''' description is stored, the result is an empty string.
    ''' </summary>
    Private Function GenerateDescriptionText(ByVal memberName As String) As String
        'Atribute VB_Description = "..."
        Dim attName As String = "VB_Description"
        If memberName.Length > 0 Then
            attName = memberName & "." & attName
        End If

        Dim descriptionText As String = String.Empty
        Dim attValue As String = Nothing
        If _projectItem.Attributes.TryGetValue(attName, attValue) Then
            ' The pattern matches the two-character escapes backslash-r and backslash-n as stored
            ' in the text, not real line breaks. Each becomes a space, so the summary stays on one
            ' line.
            attValue = Regex.Replace(attValue, "\\r|\\n", " ")
            descriptionText = FormatCode("''' <summary>§n''' §0§n''' </summary>§n", attValue)
            If _projectItem.RendersAsUserControl Then
                descriptionText &= FormatCode("<§0Description(§1)>§n", SimplifyNamespace("System.ComponentModel"), attValue.EmbedInQuotes())
            End If
        End If

        Return descriptionText
    End Function

    Private Function GenerateDispIdAttribute(ByVal symbol As VBSymbol, Optional insideInterface As Boolean = False) As String
        Dim dispIdValue As String = String.Empty

        ' In a class that is not public, only the default member gets DispId 0. In a public class,
        ' the default member gets 0 and the enumerator member gets -4, but only when compatibility
        ' need not be preserved or the member is written into the mirror interface. Otherwise the
        ' result is an empty string.
        If Not _projectItem.IsPublicClass Then
            If symbol.IsDefaultMember() Then dispIdValue = "0"
        ElseIf Not _projectItem.MustPreserveCompatibility OrElse insideInterface Then
            If symbol.IsDefaultMember() Then
                dispIdValue = "0"
            ElseIf symbol.TestModifiers(SymbolModifiers.Enumerator) Then
                dispIdValue = "-4"  ' enumerator
            End If
        End If

        If dispIdValue.Length > 0 Then
            dispIdValue = FormatCode("<§0DispId(§1)>§n", SimplifyNamespace("System.Runtime.InteropServices"), dispIdValue)
            ' The trailing tab indents the member text that GenerateImplementsText places right
            ' after the attribute inside the interface.
            If insideInterface Then dispIdValue &= vbTab
        End If
        Return dispIdValue
    End Function

    ''' <summary>
    ''' Writes the top of the generated file: Option Compare when set, Option Explicit Off when
    ''' OptionExplicit is False, Option Strict Off, any BeforeCode followed by a blank line, and
    ''' then the Imports lines.
    ''' </summary>
    Private Sub GenerateFileHeader()
        If _projectItem.OptionCompare IsNot Nothing Then EmitCode("§0§n", _projectItem.OptionCompare)
        If Not _projectItem.OptionExplicit Then EmitCode("Option Explicit Off§n")
        EmitCode("Option Strict Off ' Código convertido do VB6 possui Option Strict Off por padrão§n§n")
        EmitCode(_projectItem.BeforeCode)

        If _projectItem.BeforeCode.Length > 0 Then EmitCode("§n")

        ' Project-wide imports are merged into the item's own list. A namespace the item already
        ' has keeps the item's value, so the item's setting wins.
        For Each impEntry In _project.ImportedNamespaces
            Dim impNamespace = impEntry.Key
            If Not _projectItem.ImportedNamespaces.ContainsKey(impNamespace) Then
                _projectItem.ImportedNamespaces.Add(impNamespace, impEntry.Value)
            End If
        Next

        ' Gerar código de importação de namespaces
        For Each imp In _projectItem.ImportedNamespaces
            ' Only entries whose value is True are written. False entries stay in the list but
            ' produce no Imports line.
            If imp.Value Then EmitCode("Imports §0§n", imp.Key)
        Next

        ' The namespace of the event handler types is imported when the item uses library
        ' delegates or generates event dispatchers.
        If _projectItem.UsesVB6LibraryDelegates OrElse _projectItem.GenerateEventDispatchers() Then
            EmitCode("Imports §0§n", Types.VB6EventHandler.Namespace)
        End If

        If _projectItem.RequiresVBAlias Then
            EmitCode("Imports VB = Microsoft.VisualBasic§n")
        End If

        'Place one empty line after the Imports statements
        EmitCode("§n")
    End Sub

    ''' <summary>
    ''' Returns statements for the start of a method body that prepare its Variant parameters. It
    ''' may also set _methodExitCode as a side effect.
    ''' </summary>
    Public Function GenerateFixOptionalParameter(ByVal methodSymb As VBSymbol) As String
        Dim result As String = String.Empty
        Dim setVarParams As New List(Of String)
        Dim projectItem As VBProjectItem = methodSymb.GetProjectItem(True)
        Dim callExitCode As String = String.Empty

        ' A ByVal, non-optional, non-array Variant known to contain an array is cloned with Clone,
        ' so changes made in the method do not reach the caller's array.
        For Each param In methodSymb.Parameters
            ' A Variant rendered as Object is read under the name NetName_Param. A local Variant
            ' with the original name is built from it through CVar6, so the body keeps using the
            ' original name. Square brackets are dropped first, so [Error] gives Error_Param.
            If param.IsVB6VariantRenderedAsObject() Then
                'Parameters rendered as Object are copied into a local Variant
                Dim arrayTag As String = If(param.IsArray(), "()", String.Empty)
                Dim methodParamName As String = DropSquareBrackets(param.NetName) & "_Param"
                result &= FormatCode("§tDim §0§1 As §2 = CVar6(§3)§n", param.NetName, arrayTag, Types.VB6Variant.Name, methodParamName)
                ' Parameters not rendered ByVal are listed as pairs of parameter name and local
                ' name, so the local's final value can be written back on exit.
                If Not param.RendersAsByVal Then
                    If callExitCode.Length > 0 Then callExitCode &= ", "
                    callExitCode &= FormatCode("§0, §1", methodParamName, param.NetName)
                End If
            ElseIf Not param.IsOptionalParameter AndAlso
                   Not param.IsArray AndAlso
                   param.IsVB6Variant() AndAlso
                   param.RendersAsByVal AndAlso
                   param.GetOption("VariantContainsArray") Then
                'Preprocess Variant parameters passed By Value (no need to pass ByRef)
                '-Garantir que a variant passada por valor não recebe o array original (just assigned, not copied)
                result &= FormatCode("§t§0 = §0.Clone()    ' Certifique-se que o array interno seja clonado §n", param.Name)
            End If

            ' If the argument is optional and the underlying variable got a type, and that variable is typeless,
            ' convert it to Variant
            If param.IsOptionalParameter AndAlso param.IsVariant Then
                ' An optional, typeless parameter whose default is empty, "Empty" or "Null" is
                ' collected for FixOptionalParameter6. A missing projectItem counts as typeless.
                If projectItem Is Nothing OrElse
                   (param.EvalInferredTypeName(projectItem, Nothing) = "Variant") OrElse
                   param.IsVB6Variant Then

                    If param.Value IsNot Nothing AndAlso
                       IsAnyOf(param.Value.ToString(), String.Empty, "Empty", "Null") Then

                        setVarParams.Add(param.NetName)
                    End If
                End If
            End If
        Next

        ' Example: ByRef Object-rendered parameters A and B give
        ' `AssignVariantParameters6(A_Param, A, B_Param, B)`. This is stored only when methodSymb
        ' is a method, while the Dim lines are returned in every case.
        If callExitCode.Length > 0 AndAlso methodSymb.IsMethod() Then
            _methodExitCode = FormatCode("AssignVariantParameters6(§0)", callExitCode)
        End If

        ' A single FixOptionalParameter6 call lists all collected names, preceded by the
        ' ParameterAssignsDefault remark text.
        If setVarParams.Count > 0 Then
            Dim fixCode As String = FormatCode("§tFixOptionalParameter6(§0)§n", String.Join(", ", setVarParams.ToArray()))
            result &= VBWarning.GetRemarkText(methodSymb, VB6WarningID.ParameterAssignsDefault, 1) & fixCode
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns an EditorBrowsable attribute line built from the member's flags, or an empty string.
    ''' Both bits are masked together. Only the hidden bit gives Never; only the restricted bit
    ''' gives Advanced, unless the item renders as a user control. Both bits or neither give no
    ''' attribute, so &amp;H440 matches neither test.
    ''' </summary>
    Private Function GenerateHiddenAttribute(ByVal symbol As VBSymbol) As String
        Dim flagsValue As Integer = _projectItem.GetMemberFlagsValue(symbol)
        Dim visible As String = String.Empty
        ' &H40 = hidden member, &H400 = restricted member

        If (flagsValue And (&H40 Or &H400)) = &H40 Then
            visible = "Never"
        ElseIf (flagsValue And (&H40 Or &H400)) = &H400 AndAlso Not _projectItem.RendersAsUserControl Then
            visible = "Advanced"
        End If

        ' Both §0 markers receive the simplified System.ComponentModel prefix: one for the
        ' attribute and one for the enum type.
        If visible.Length > 0 Then visible = FormatCode("<§0EditorBrowsable(§0EditorBrowsableState.§1)>§n", SimplifyNamespace("System.ComponentModel"), visible)
        Return visible
    End Function

    ''' <summary>
    ''' Returns the clause appended to a method declaration. It is tried in this order, and the
    ''' first match wins: an enumerator, an interface member, an event handler, and finally the
    ''' mirror-interface Implements from GenerateImplementsText.
    ''' </summary>
    Private Function GenerateImplementsOrHandles(ByVal methodSymb As VBSymbol, ByVal memberDeclaration As String) As String
        If methodSymb.TestModifiers(SymbolModifiers.Enumerator) Then
            'Ex:
            ' Public Function NewEnum() As IUnknown
            ' End Function

            Dim interfaceCode As String = GenerateImplementsText(methodSymb, memberDeclaration)
            ' The enumerator implements IEnumerable.GetEnumerator. When the mirror interface also
            ' applies, its clause is merged in with a comma, e.g. " Implements
            ' System.Collections.IEnumerable.GetEnumerator, Class1.NewEnum".
            Return " Implements System.Collections.IEnumerable.GetEnumerator" & interfaceCode.Replace(" Implements ", ", ")
        End If

        Dim interfaceName As String = Nothing
        ' FindInterfaceName returns the interface source and sets interfaceName to the member's
        ' name within that interface.
        Dim eventSource = _projectItem.FindInterfaceName(methodSymb, interfaceName)

        If eventSource IsNot Nothing Then
            'The method implements a member of an interface
            Dim interfaceSymbol As VBSymbol = _projectItem.FindSymbol(eventSource, Nothing, True, Nothing, "")
            Dim interfaceTypeName As String = interfaceSymbol.NetName
            ' An interface outside the project uses its full type name. An interface inside the
            ' project is replaced by the first implemented interface name ending in "." plus that
            ' name, compared case-sensitively.
            If Not interfaceSymbol.IsInProject(_project) Then
                interfaceTypeName = interfaceSymbol.GetTypeFullName(_project)
            Else
                For Each implementedInterface As String In _projectItem.ImplementedInterfaces
                    If implementedInterface.EndsWith("." & interfaceTypeName, StringComparison.Ordinal) Then
                        interfaceTypeName = implementedInterface
                        Exit For
                    End If
                Next
            End If
            Return FormatCode(" Implements §0.§1", interfaceTypeName.RenameIfReserved(), interfaceName)
        End If

        ' The method is not an interface member, so an event source is looked up next. When none
        ' is found, the method may still need the mirror-interface clause.
        eventSource = _projectItem.FindEventSourceName(methodSymb, interfaceName, False)
        If eventSource Is Nothing Then
            Return GenerateImplementsText(methodSymb, memberDeclaration)
        End If

        ' Handlers are resolved against WithEvents fields. A source equal to the item's kind name
        ' maps to the item itself.
        Dim eventSymbol As VBSymbol = _projectItem.WithEventsSymbols(eventSource)
        If eventSymbol Is Nothing AndAlso EqualStrings(eventSource, _projectItem.Kind.ToString()) Then
            eventSymbol = _projectItem.Symbol
        End If
        If eventSymbol Is Nothing Then
            If ConditionalBreak(1) Then Stop
            Return String.Empty
        End If

        Dim eventCode As String
        ' Item-level events on forms and user controls are wired to MyBase, but only for the event
        ' names listed. When CheckEventWithWarning returns False, the method gets no Handles
        ' clause.
        If _projectItem.IsForm AndAlso IsAnyOf(eventSource, _projectItem.Kind.ToString()) Then
            'Ex: Private Sub Form_Initialize() Handles MyBase.Initialize
            If CheckEventWithWarning(_projectItem.Symbol, interfaceName, "Initialize", "Terminate") Then
                eventCode = FormatCode(" Handles MyBase.§0", interfaceName)
            Else
                eventCode = String.Empty
            End If

        ElseIf _projectItem.RendersAsUserControl AndAlso EqualStrings(eventSource, _projectItem.Kind.ToString()) Then
            'Ex: UserControl:
            'Private Sub UserControl_Initialize() Handles MyBase.Initialize
            'Private Sub UserControl_Terminate() Handles MyBase.Terminate
            'Private Sub UserControl_ReadProperties() Handles MyBase.ReadProperties
            'Private Sub UserControl_WriteProperties() Handles MyBase.WriteProperties
            If CheckEventWithWarning(_projectItem.Symbol, interfaceName, "Initialize", "Terminate",
                                    "InitProperties", "ReadProperties", "WriteProperties") Then
                eventCode = FormatCode(" Handles MyBase.§0", interfaceName)
            Else
                eventCode = String.Empty
            End If

        ElseIf _projectItem.Kind = ProjectItemKind.DataEnvironment AndAlso IsAnyOf(eventSource, "DataEnvironment") Then
            ' Events of the DataEnvironment item itself get no Handles clause.
            eventCode = String.Empty

        ElseIf eventSymbol.IsGdiFont() Then
            ' A GDI font event source gets a warning and no Handles clause.
            AppendWarning(VB6WarningID.GDIObjectHasNoMember, eventSource)
            eventCode = String.Empty
        Else
            '
            'determine the object with the eventSource name
            '
            Dim eventTypeSymbol = eventSymbol.EvalTypeSymbol(_projectItem)
            Dim eventType = TryCast(eventTypeSymbol.Value, Type)
            ' When the field's type is a .NET interface whose VB6AnnotationAttribute sets
            ' UseClassSuffix, the event is looked up on the type with "Class" appended to the
            ' name.
            If eventType IsNot Nothing AndAlso eventType.IsInterface Then
                Dim vb6IntfAttr = GetCustomAttribute(Of VB6AnnotationAttribute)(eventType)
                If vb6IntfAttr IsNot Nothing AndAlso vb6IntfAttr.UseClassSuffix Then
                    eventTypeSymbol = _projectItem.FindTypeSymbol(eventTypeSymbol.FullName & "Class", Nothing)
                End If
            End If

            ' The rename engine and then the special rules may change the event name. A
            ' special-rule rename is accepted without the CheckEventWithWarning test.
            If VBSolution.RenameEngine IsNot Nothing Then
                interfaceName = VBSolution.RenameEngine.RenameEvent(eventTypeSymbol, methodSymb, interfaceName)
            End If

            Dim altEventName = SpecialRulesManager.RenameEvent(eventTypeSymbol, methodSymb, interfaceName)
            If altEventName IsNot Nothing Then interfaceName = altEventName

            If altEventName Is Nothing AndAlso Not CheckEventWithWarning(eventTypeSymbol, interfaceName) Then
                eventCode = String.Empty
            Else
                ' Event names are translated through the TranslateEvents pairs of the .NET type's
                ' VB6ObjectAttribute, and a name with no pair is kept. When no .NET type is found,
                ' TranslateEvent on the symbol is used instead.
                Dim evntSrcType = ConvertTypeNameToNetType(eventTypeSymbol.FullName, Nothing, False)
                If evntSrcType IsNot Nothing Then
                    Dim objectAttr = GetCustomAttribute(Of VB6ObjectAttribute)(evntSrcType)
                    If objectAttr IsNot Nothing Then interfaceName = FindNameInPairList(objectAttr.TranslateEvents, interfaceName, False, interfaceName)

                Else
                    interfaceName = eventTypeSymbol.TranslateEvent(interfaceName)
                End If

                ' Example: a WithEvents field Text1 yields " Handles Text1.X", where X is the
                ' translated event name.
                eventCode = FormatCode(" Handles §0.§1", eventSymbol.NetName, interfaceName)
            End If
        End If

        Return eventCode
    End Function

    ''' <summary>
    ''' Returns " Implements Item.Member" and appends the member to the mirror interface built in
    ''' _interfaceCode. This happens only when a declaration is given, the item generates an
    ''' interface and the member is public; otherwise the result is an empty string.
    ''' </summary>
    Private Function GenerateImplementsText(ByVal methodSymb As VBSymbol, ByVal memberDeclaration As String) As String
        If memberDeclaration Is Nothing OrElse Not _projectItem.GeneratesInterface() OrElse methodSymb.Scope <> SymbolScope.Public Then
            Return String.Empty
        End If

        ' The last replaced statement text, when set, is used instead of the declaration passed
        ' in.
        If _lastReplaceStatementText IsNot Nothing Then
            memberDeclaration = _lastReplaceStatementText
        End If

        '
        'and generate a mirror interface
        '
        memberDeclaration = Regex.Replace(memberDeclaration, "(?<=(Default|ReadOnly|WriteOnly)\b.+)?(Public\s+)?(Shadows\s+)?", String.Empty, RegexOptions.IgnoreCase)
        ' The preceding Replace removes the Public and Shadows keywords, since an interface member
        ' carries neither. The member is then written with its DispId attribute in front and a tab
        ' indent.
        AppendCode(_interfaceCode, "§t§0§n", GenerateDispIdAttribute(methodSymb, insideInterface:=True) & memberDeclaration)
        Return FormatCode(" Implements §0.§1", _projectItem.Name.RenameIfReserved(), methodSymb.Name)
    End Function
End Class
