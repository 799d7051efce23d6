' Generates VB.NET source text for converted VB6 code: property declarations, pending local
' declarations, merged If conditions, MarshalAs attributes, helper members for user-defined types,
' Variant conversion operators and a project object attribute. Each generator fills §-numbered
' templates through OutputCode.FormatCode and returns a string for the caller to splice into the
' output. The generators read the partial class's shared state (_projectItem, _project,
' _codeIndentLevel). GeneratePropertyCode can also write a header straight into _codeBuilder, and
' it marks the property symbol with UseVB6Array as a lasting side effect. GeneratePropertyCode
' builds on GenerateSerializationAttributes and GenerateReturnValueInitialization, and
' GenerateUDTInitialization builds on GenerateSetNothingCode.
Option Compare Binary
Option Explicit On
Option Strict On

Imports VBLibrary
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class CodeGenerator


    ''' <summary>
    ''' Placeholders follow FormatCode's argument order: §0 is the simplified InteropServices
    ''' prefix, §1 the unmanaged type, §2 sizeConst and §3 the array subtype. For example,
    ''' unmanagedType "ByValArray" with sizeConst "10" and a Long element gives
    ''' MarshalAs(UnmanagedType.ByValArray, SizeConst:=10, ArraySubType:=UnmanagedType.I4), with the
    ''' namespace prefix on each name.
    ''' </summary>
    Private Function GenerateMarshalAsAttribute(unmanagedType As String, Optional sizeConst As String = Nothing,
                                                Optional elementSymbol As VBSymbol = Nothing) As String
        Dim Params As String = String.Empty
        Dim arraySubType As String = String.Empty

        ' Only Nothing is tested here, so an empty sizeConst string still adds a SizeConst
        ' argument.
        If sizeConst IsNot Nothing Then Params += ", SizeConst:=§2"
        If elementSymbol IsNot Nothing Then
            ' The VB6 element type name is lowered before it is compared, so casing does not
            ' matter. VB6 Integer is 16-bit and Long is 32-bit, which is why they map to I2 and
            ' I4. Any type not listed leaves arraySubType empty, and then no ArraySubType argument
            ' is written.
            Select Case elementSymbol.TypeName.ToLower
                Case "boolean"
                    arraySubType = "VariantBool"
                Case "byte"
                    arraySubType = "U1"
                Case "integer"
                    arraySubType = "I2"
                Case "long"
                    arraySubType = "I4"
                Case "single"
                    arraySubType = "R4"
                Case "double"
                    arraySubType = "R8"
                Case "currency"
                    arraySubType = "Currency"
                Case "string"
                    arraySubType = "BStr"
                Case "object", "variant"
                    arraySubType = "IDispatch"
            End Select
            ' All four values are always passed to FormatCode below, so a slot that the template
            ' does not use is simply ignored.
            If arraySubType.Length > 0 Then Params += ", ArraySubType:=§0UnmanagedType.§3"
        End If

        Dim Code = "<§0MarshalAs(§0UnmanagedType.§1" + Params + ")>§n"
        Return OutputCode.FormatCode(Code, SimplifyNamespace("System.Runtime.InteropServices"), unmanagedType,
                                     sizeConst, arraySubType)
    End Function

    ''' <summary>
    ''' Joins the conditions of nested If statements into one AndAlso chain. ifIndexes is read from
    ''' index 1 through bodyLevel, so index 0 is skipped and the array needs at least bodyLevel+1
    ''' entries. Each condition is the statement's first argument, converted as a scalar and wrapped
    ''' by formatMask through §0. For example, bodyLevel 2 with mask "(§0)" and conditions a &gt; 1
    ''' and b gives "If (a &gt; 1) AndAlso (b) Then".
    ''' </summary>
    Private Function GenerateMergeIfsCode(statements As List(Of VBStatement), formatMask As String, bodyLevel As Integer,
                                          ifIndexes() As Integer) As String
        Dim Code = "If "

        For i = 1 To bodyLevel
            If i > 1 Then Code += " AndAlso "
            Code += OutputCode.FormatCode(formatMask, ConvertExpression(statements(ifIndexes(i)).Arguments(0), ArgumentKind.Scalar))
        Next i
        Return Code + " Then"
    End Function

    ''' <summary>
    ''' Emits declarations for the local symbols of parentSymbol, skipping each one for which the
    ''' procedure info's IsLocalVariableGenerated returns True. Each declaration is preceded by any
    ''' unused-member warning text. The result is returned, not appended anywhere.
    ''' </summary>
    Private Function GeneratePendingLocalSymbols(parentSymbol As VBSymbol, indent As Boolean) As String
        ' When indent is set, every declaration line gets one §t level.
        Dim localIndent As String = If(indent, "§t", String.Empty)
        Dim Code = String.Empty

        Dim currProc = _projectItem.GetProcInfo(parentSymbol)
        For Each currSymbol In parentSymbol.GetLocalSymbols(False)
            If currProc.IsLocalVariableGenerated(currSymbol, True) Then Continue For

            Dim currCode As String
            ' Constants are prepared by PrepareConstForConversion before conversion and are always
            ' written with Const, whether or not they carry the Static modifier.
            If currSymbol.Kind = SymbolKind.Const Then
                PrepareConstForConversion(currSymbol)
                currCode = ConvertSymbol(currSymbol, localIndent + "Const ") + vbNewLine
            Else
                ' Static locals keep the Static keyword so their value survives between calls; all
                ' other locals become Dim.
                Dim localIndentPrefix = localIndent + If(currSymbol.TestModifiers(SymbolModifiers.Static), "Static ", "Dim ")
                currCode = ConvertSymbol(currSymbol, localIndentPrefix)
                ' Arrays get no initializer. Scalar String and AutoStringBuilder locals get "" so
                ' they start empty as VB6 strings do, rather than as Nothing as a .NET String
                ' does. Object locals get an explicit Nothing.
                If Not currSymbol.IsArray() Then
                    ' The pattern is anchored at the end and ignores case, so it only matches when
                    ' the declaration text ends with one of those two type names. For example,
                    ' "Dim s As String" becomes "Dim s As String = """"".
                    If Regex.IsMatch(currCode, " As (String|AutoStringBuilder)$", RegexOptions.IgnoreCase) Then
                        currCode += " = """""
                    ElseIf currCode.EndsWith(" As Object", StringComparison.Ordinal) Then
                        currCode += " = Nothing"
                    End If
                End If
                currCode += vbNewLine
            End If

            ' Warnings here always use MigrationMode.Off, and the warning text is placed before
            ' the declaration it refers to.
            Code += GetUnusedMemberWarning(currSymbol, currCode, True, MigrationMode.Off) + currCode
        Next

        Return Code
    End Function


    ''' <summary>
    ''' Merges the VB6 Get, Let and Set procedures of one property into a single .NET Property. The
    ''' steps are: check accessor parameters; choose scope and value parameter from Let (else Set);
    ''' compute attributes and the declaration line; add a private alias for mixed-visibility
    ''' interface members; emit Get; emit one Set that dispatches between Let and Set bodies; then
    ''' add Locked6 or ShouldSerialize/Reset members when they apply.
    ''' </summary>
    Private Function GeneratePropertyCode(propData As VBPropertyData) As String
        Dim mainSymbol As VBSymbol = propData.Symbol
        Dim getSymbol As VBSymbol = propData.GetSymbol
        Dim letSymbol As VBSymbol = propData.LetSymbol
        Dim setSymbol As VBSymbol = propData.SetSymbol
        Dim lastArgSymbol As VBSymbol = Nothing
        Dim scope As SymbolScope

        Dim getDescription As String = String.Empty
        Dim letDescription As String = String.Empty
        Dim setDescription As String = String.Empty


        ' When the remove mode is Off, the unused-member header is written straight into
        ' _codeBuilder at the current indent. The same text also starts the returned declaration
        ' below.
        Dim header As String = GetUnusedMemberWarning(mainSymbol, Nothing, False, _currentBlockRemoveMode)
        If _currentBlockRemoveMode = MigrationMode.Off Then _
            OutputCode.AppendCode(_codeBuilder, _codeIndentLevel, header)

        ' Remarks produced by each parameter check are collected into that accessor's description,
        ' which is written at the top of its block further down.
        If getSymbol IsNot Nothing Then CheckPropertyParameters(getSymbol, VB6WarningID.PropGetHasBadParam,
                                                                getDescription, mainSymbol)
        ' The Let procedure takes precedence. Its scope and its last parameter, the assigned
        ' value, define the generated Set accessor.
        If letSymbol IsNot Nothing Then
            scope = letSymbol.Scope
            lastArgSymbol = letSymbol.LastParameter
            CheckPropertyParameters(letSymbol, VB6WarningID.PropLetHasBadParam, letDescription, mainSymbol)
        End If
        If setSymbol IsNot Nothing Then
            CheckPropertyParameters(setSymbol, VB6WarningID.PropGetHasBadParam, setDescription, mainSymbol)
            Dim currLastArgSymbol As VBSymbol = setSymbol.LastParameter

            ' With only a Set procedure, that procedure supplies both the scope and the value
            ' parameter.
            If letSymbol Is Nothing Then
                scope = setSymbol.Scope
                lastArgSymbol = currLastArgSymbol
            Else
                ' When Let and Set differ in scope, the wider of the two is used and a remark is
                ' added to the Set part.
                If setSymbol.Scope <> scope Then
                    scope = VBSymbols.HigherVisibilityScope(scope, propData.SetSymbol.Scope)
                    setDescription += VBWarning.GetRemarkText(mainSymbol, VB6WarningID.PropSetLetDifferentVisibility_2, 2)
                End If
                ' The Set accessor is declared with the Let parameter's name, so the Set body gets
                ' a local named after its own parameter. For example, a Let parameter vNew and a
                ' Set parameter oNew give "Dim oNew As <Let parameter type> = vNew" before the Set
                ' code.
                If lastArgSymbol.Name <> currLastArgSymbol.Name Then
                    setDescription += VBWarning.GetRemarkText(mainSymbol, VB6WarningID.PropSetLetDifferentArgName_2, 2,
                                                              lastArgSymbol.Name, currLastArgSymbol.Name) +
                                      OutputCode.FormatCode("§t§tDim §1 As §2 = §0§n", lastArgSymbol.Name,
                                                            currLastArgSymbol.Name,
                                                            ConvertSymbolType(lastArgSymbol, False, False, False))
                End If
            End If
        End If

        ' UseVB6Array comes from Get when present, else from the value parameter. It is copied
        ' onto mainSymbol before mainSymbolTypeName is computed, and the flag stays on the symbol
        ' after this call.
        Dim useVB6Array As Boolean = False
        If getSymbol IsNot Nothing Then
            useVB6Array = getSymbol.TestModifiers(SymbolModifiers.UseVB6Array)
        ElseIf lastArgSymbol IsNot Nothing Then
            useVB6Array = lastArgSymbol.TestModifiers(SymbolModifiers.UseVB6Array)
        End If
        If useVB6Array Then mainSymbol.SetModifiers(SymbolModifiers.UseVB6Array)

        ' An accessor gets its own access keyword only when its scope differs from the property's.
        ' Get uses its ScopeText, while Let/Set uses the scope name followed by a space.
        Dim getPropAccessPrefix As String = String.Empty
        Dim letPropAccessPrefix As String = String.Empty
        If getSymbol IsNot Nothing Then _
            getPropAccessPrefix = If(propData.GetSymbol.Scope <> mainSymbol.Scope, propData.GetSymbol.ScopeText,
                                     String.Empty)
        If lastArgSymbol IsNot Nothing Then _
            letPropAccessPrefix = If(scope <> mainSymbol.Scope, scope.ToString() + " ", String.Empty)

        Dim defaultPrefix As String = String.Empty
        ' Only a default member that IsDefaultProperty accepts is written with Default. Any other
        ' default member keeps no Default keyword, and a remark is added to the header instead.
        If mainSymbol.IsDefaultMember Then
            If mainSymbol.IsDefaultProperty Then
                defaultPrefix = "Default "
            Else
                header += VBWarning.GetRemarkText(mainSymbol, VB6WarningID.DefaultMemberNotSupportedForProperty, 0)
            End If
        End If

        Dim netSymbolName = mainSymbol.NetName
        Dim mainSymbolTypeName = ConvertSymbolType(mainSymbol, False, False, False)
        ' A remark notes when the Get return type was inferred rather than declared.
        If getSymbol IsNot Nothing AndAlso _projectItem.InferredTypes.ContainsKey(getSymbol.GetReturnSymbol()) Then
            header += VBWarning.GetRemarkText(Nothing, VB6WarningID.PropertyReturnInferred, 0, netSymbolName)
        End If

        Dim propDeclBuilder = New StringBuilder()
        propDeclBuilder.Append(header)
        propDeclBuilder.Append(GenerateDescriptionText(mainSymbol.Name))
        propDeclBuilder.Append(GenerateCustomAttributes(mainSymbol, False))
        propDeclBuilder.Append(GenerateDispIdAttribute(mainSymbol, False))
        If _projectItem.BindableProperties.Contains(mainSymbol.Name) Then _
            OutputCode.AppendCode(propDeclBuilder, "<§0Bindable(§0BindableSupport.Yes)>§n",
                                  SimplifyNamespace("System.ComponentModel"))

        ' For user-control output, a property is hidden from the designer and not serialized when
        ' it has modifiers, is runtime-only, or has accessor-level access. Every other property
        ' takes its attributes from GenerateSerializationAttributes.
        If _projectItem.RendersAsUserControl() Then
            If propData.GetModifiersText(False) <> String.Empty OrElse
               _projectItem.RuntimeOnlyProperties.Contains(mainSymbol.Name) OrElse getPropAccessPrefix <> String.Empty OrElse
               letPropAccessPrefix <> String.Empty Then
                OutputCode.AppendCode(propDeclBuilder,
                                      "<§0Browsable(False)>§n<§0DesignerSerializationVisibility(§0DesignerSerializationVisibility.Hidden)>§n",
                                      SimplifyNamespace("System.ComponentModel"))
            Else
                OutputCode.AppendCode(propDeclBuilder, GenerateSerializationAttributes(propData))
            End If
        End If
        OutputCode.AppendCode(propDeclBuilder, GenerateHiddenAttribute(mainSymbol))

        Dim pakParam As String = String.Empty
        ' The optional _assignmentKind parameter defaults to PropertyAssignmentKind.Let and
        ' follows the existing parameters; a comma is added only when ParametersCount > 0. When
        ' present, it later replaces the IsObject6 test that chooses between the Let and Set
        ' bodies.
        If mainSymbol.MustPreserveAssignmentKind Then
            If mainSymbol.ParametersCount > 0 Then pakParam = ", "
            pakParam += OutputCode.FormatCode("Optional _assignmentKind As §0 = §0.Let", Types.PropertyAssignmentKind.Name)
        End If

        If getSymbol IsNot Nothing Then
            ' An inferred property type is replaced by the Get procedure's type. An array Get
            ' gains "()" unless the VB6 array wrapper is used or the type already ends in
            ' parentheses holding only commas: "Integer" becomes "Integer()", while "Integer(,)"
            ' is left as is.
            If _projectItem.InferredTypes.ContainsKey(mainSymbol) Then mainSymbolTypeName = ConvertSymbolType(getSymbol, False, False, False)
            If getSymbol.IsArray AndAlso Not useVB6Array AndAlso Not Regex.IsMatch(mainSymbolTypeName, "\(,*\)$") _
                Then mainSymbolTypeName += "()"
        End If

        Dim symbolParams = OutputCode.FormatCode("§0§1", ConvertSymbolList(mainSymbol.Parameters, Nothing), pakParam)
        ' An empty parameter list produces no parentheses at all.
        If symbolParams <> String.Empty Then symbolParams = "(" + symbolParams + ")"

        Dim mainPropCode = OutputCode.FormatCode("§0§1§2§3Property §4§5 As §6",
                                                 defaultPrefix, mainSymbol.ScopeText, GetShadowsPrefix(netSymbolName),
                                                 propData.GetModifiersText(False), netSymbolName,
                                                 symbolParams, mainSymbolTypeName)
        propDeclBuilder.Append(mainPropCode)

        ' When an accessor has its own access keyword, the text handed to
        ' GenerateImplementsOrHandles drops a leading "Default " (8 characters) and then "Public "
        ' (7 characters), and is prefixed with GetModifiersText(True). propDeclBuilder keeps the
        ' original line.
        If getPropAccessPrefix <> String.Empty OrElse letPropAccessPrefix <> String.Empty Then
            If mainPropCode.StartsWith("Default ", StringComparison.Ordinal) _
                Then mainPropCode = mainPropCode.Substring(8).TrimStart()
            If mainPropCode.StartsWith("Public ", StringComparison.Ordinal) _
                Then mainPropCode = mainPropCode.Substring(7).TrimStart()

            mainPropCode = propData.GetModifiersText(True) + mainPropCode
        End If

        Dim implementsOrHandles = GenerateImplementsOrHandles(mainSymbol, mainPropCode)

        ' In ClassAndInterface mode, a public property with accessor-level access gets a remark
        ' placed in front, and its Implements/Handles clause is removed from the main declaration.
        ' For a parameterless property, a private _Aliased property carrying that clause is
        ' inserted first. It is ReadOnly and forwards to Get when only the Set accessor has its
        ' own scope, and WriteOnly and forwards to Set when only Get does. If both accessors
        ' differ, no alias is written.
        If (_projectItem.RenderMode = ClassRenderMode.ClassAndInterface) AndAlso mainSymbol.IsPublic Then
            If getPropAccessPrefix <> String.Empty OrElse letPropAccessPrefix <> String.Empty Then
                Dim errId As VB6WarningID = VB6WarningID.UserPropNoCompilerWonShadow_2
                If mainSymbol.ParametersCount > 0 Then
                    errId = VB6WarningID.UserCustomEventNoInterface_2
                ElseIf getPropAccessPrefix = String.Empty Then
                    propDeclBuilder.Insert(0, OutputCode.FormatCode("Private ReadOnly Property §0_Aliased() As §1" +
                                                                    "§2§n§tGet§n§t§tReturn §0§n§tEnd Get§nEnd Property§n§n", mainSymbol.NetName, ConvertSymbolType(mainSymbol, False, False, False),
                                                                    implementsOrHandles))
                ElseIf letPropAccessPrefix = String.Empty Then
                    propDeclBuilder.Insert(0, OutputCode.FormatCode("Private WriteOnly Property §0_Aliased() As §1" +
                                                                    "§2§n§tSet(value As §1)§n§t§t§0 = value§n§tEnd Set§nEnd Property§n§n", mainSymbol.NetName, ConvertSymbolType(mainSymbol, False, False, False),
                                                                    implementsOrHandles))
                End If
                propDeclBuilder.Insert(0, VBWarning.GetRemarkText(mainSymbol, errId, 0, mainSymbol.NetName, _projectItem.Name))
                implementsOrHandles = String.Empty
            End If
        End If

        OutputCode.AppendCode(propDeclBuilder, "§0§n", implementsOrHandles)

        ' The Get block holds, in order: the accessor keyword, the parameter-check remarks, UDT
        ' return-value initialization, the optional-parameter fix, and then the converted body.
        If getSymbol IsNot Nothing Then
            Dim returnValueInitialization As String = GenerateReturnValueInitialization(mainSymbol) +
                                                      GenerateFixOptionalParameter(mainSymbol)
            OutputCode.AppendCode(propDeclBuilder, "§t§0Get§n§1§2§3§tEnd Get§n", getPropAccessPrefix,
                                  getDescription, returnValueInitialization, propData.GetCode)
        End If

        ' The Set block exists whenever a value parameter was found, whether from Let or from Set.
        If lastArgSymbol IsNot Nothing Then
            Dim arraySpec As String = String.Empty
            ' A trailing parenthesized part of the type is split off unless the VB6 array wrapper
            ' is used. If the value parameter does not already end with that part plus " As " plus
            ' the base type, the text after its first As is replaced with the base type. For
            ' example, property type String and parameter "v As Variant" give "Set(v As String)".
            Dim arraySpecMatch As Match = Regex.Match(mainSymbolTypeName, "^(?<name>.+)(?<par>\(.*\))$")
            If (arraySpecMatch.Success) AndAlso (Not useVB6Array) Then
                mainSymbolTypeName = arraySpecMatch.Groups("name").Value
                arraySpec = arraySpecMatch.Groups("par").Value
            End If

            Dim lastArgName As String = ConvertSymbol(lastArgSymbol, String.Empty)
            If (Not lastArgName.EndsWith(arraySpec + " As " + mainSymbolTypeName, StringComparison.Ordinal)) _
                Then lastArgName = Regex.Replace(lastArgName, "(?<=\bAs\s+).+$", mainSymbolTypeName,
                                                 RegexOptions.IgnoreCase)

            OutputCode.AppendCode(propDeclBuilder, "§t§0Set(§1)§n", letPropAccessPrefix, lastArgName)
            OutputCode.AppendCode(propDeclBuilder, 1, GenerateFixOptionalParameter(mainSymbol))
            ' For OLE_OPTEXCLUSIVE properties, a ProcessOleOptExclusiveProperty call gets the
            ' value parameter name and the property name, and runs before the body.
            If Functions.EqualStrings(mainSymbol.TypeName, "OLE_OPTEXCLUSIVE") Then _
                OutputCode.AppendCode(propDeclBuilder, "§t§0.ProcessOleOptExclusiveProperty(Me, §1, ""§2"")§n", Types.VB6Utils.Name,
                                      lastArgSymbol.Name, mainSymbol.NetName)
            ' When only one of Let and Set exists, its body is used directly. When both exist, a
            ' runtime test chooses between them: IsObject6 on the value, or _assignmentKind when
            ' that parameter was added. The Let body is taken in the non-object case.
            If setSymbol Is Nothing Then
                OutputCode.AppendCode(propDeclBuilder, "§0§1", letDescription, propData.LetCode)
            ElseIf letSymbol Is Nothing Then
                OutputCode.AppendCode(propDeclBuilder, "§0§1", setDescription, propData.SetCode)
            Else
                If pakParam.Length = 0 Then
                    OutputCode.AppendCode(propDeclBuilder, 0, "§t§tIf Not IsObject6(§0) Then§n", lastArgSymbol.Name)
                Else
                    OutputCode.AppendCode(propDeclBuilder, 0, "§t§tIf _assignmentKind = §0.Let Then§n", Types.PropertyAssignmentKind.Name)
                End If
                OutputCode.AppendCode(propDeclBuilder, 1, "§0§1", letDescription, propData.LetCode)
                OutputCode.AppendCode(propDeclBuilder, 0, "§tElse§n")
                OutputCode.AppendCode(propDeclBuilder, 1, "§0§1", setDescription, propData.SetCode)
                OutputCode.AppendCode(propDeclBuilder, 0, "§tEnd If§n")
            End If
            OutputCode.AppendCode(propDeclBuilder, "§tEnd Set§n")
        End If
        OutputCode.AppendCode(propDeclBuilder, "End Property§n")

        ' With Option Compare Binary these comparisons are case-sensitive. A designer-hosted item
        ' with a Boolean Locked property gets a public Locked6 that forwards to Locked, unless a
        ' Locked6 symbol already exists.
        If mainSymbol.Name = "Locked" AndAlso mainSymbol.TypeName = "Boolean" AndAlso _projectItem.HasDesigner AndAlso
           _projectItem.FindSymbol("Locked6", Nothing, False, Nothing, "") Is Nothing Then
            OutputCode.AppendCode(propDeclBuilder,
                                  "§n' A propriedade Locked6 porque Locked conflita com a propriedade de ambiente .NET§n" +
                                  "Public Property Locked6() As Boolean§n" +
                                  "§tGet§n§t§tReturn Me.Locked§n§tEnd Get§n" +
                                  "§tSet(value As Boolean)§n§t§tMe.Locked = value§n§tEnd Set§n" +
                                  "End Property§n§n")
        End If

        Dim defValue As String = String.Empty
        ' For a serialized OLE_COLOR property with a default, the default is translated by trying
        ' the bare name, then the VBRUN.ColorConstants name, then the VBRUN.SystemColorConstants
        ' name. If none of them translates, no extra members are added.
        If Functions.EqualStrings(propData.Symbol.TypeName, "OLE_COLOR") AndAlso
           PropertyIsSerialized(propData, defValue, False) AndAlso
           defValue.Length > 0 _
            Then
            Dim netDefValue = TranslateHelpers.TranslateVB6ColorConstant(defValue)
            If netDefValue Is Nothing Then netDefValue =
                                           TranslateHelpers.TranslateVB6ColorConstant(
                                               "VBRUN.ColorConstants." + defValue)
            If netDefValue Is Nothing Then netDefValue =
                                           TranslateHelpers.TranslateVB6ColorConstant(
                                               "VBRUN.SystemColorConstants." + defValue)
            If netDefValue IsNot Nothing Then
                ' The ShouldSerialize<Name> and Reset<Name> pair follows the naming the Windows
                ' Forms designer looks for. The EditorBrowsable Never attribute keeps both members
                ' out of IntelliSense.
                Dim serializationAttribute = OutputCode.FormatCode(
                    "<§0EditorBrowsable(§0EditorBrowsableState.Never)>§n",
                    SimplifyNamespace("System.ComponentModel"))

                ' Only the property names listed here give their generated ShouldSerialize and
                ' Reset members the Shadows keyword.
                Dim shadowsQualifier = If(Functions.IsAnyOf(mainSymbol.NetName, "BackColor", "ForeColor", "FillColor",
                                                            "ScaleLeft", "ScaleTop", "ScaleWidth", "ScaleHeight"),
                                          "Shadows ",
                                          String.Empty)

                OutputCode.AppendCode(propDeclBuilder,
                                      "§n§0Public §1Function ShouldSerialize§2() As Boolean§n" +
                                      "§tReturn Not Me.§2.Equals(§3)§n" +
                                      "End Function§n§n",
                                      serializationAttribute, shadowsQualifier, mainSymbol.NetName, netDefValue)
                OutputCode.AppendCode(propDeclBuilder, "§0Public §1Sub Reset§2()§n" +
                                                       "§tMe.§2 = §3§n" +
                                                       "End Sub§n§n",
                                      serializationAttribute, shadowsQualifier, mainSymbol.NetName, netDefValue)
            End If
        End If

        Return propDeclBuilder.ToString()
    End Function

    ''' <summary>
    ''' When the property type is a UDT needing initialization, returns a commented InitializeUDT
    ''' call on the property's own name, placed at the start of Get. Otherwise it returns empty.
    ''' </summary>
    Private Function GenerateReturnValueInitialization(currSymbol As VBSymbol) As String
        If currSymbol.IsUDTRequiringInitialization(_projectItem) _
            Then Return OutputCode.FormatCode("§t' A estrutura retornada requer a inicializacao§n§t§0.InitializeUDT()§n", currSymbol.NetName)
        Return String.Empty
    End Function

    ''' <summary>
    ''' A property that is not serialized is hidden from both browser and serializer. A property
    ''' named "Text" is explicitly made browsable and visible. A non-empty default adds
    ''' DefaultValue. A serialized property that is not Text and has no default gets no attributes.
    ''' </summary>
    Private Function GenerateSerializationAttributes(propData As VBPropertyData) As String
        Dim defValue As String = String.Empty
        If Not PropertyIsSerialized(propData, defValue, True) Then _
            Return OutputCode.FormatCode(
                "<§0Browsable(False)>§n<§0DesignerSerializationVisibility(§0DesignerSerializationVisibility.Hidden)>§n",
                SimplifyNamespace("System.ComponentModel"))

        Dim result As String = String.Empty
        If Functions.IsAnyOf(propData.Symbol.Name, "Text") Then _
            result = OutputCode.FormatCode(
                "<§0Browsable(True)>§n<§0DesignerSerializationVisibility(§0DesignerSerializationVisibility.Visible)>§n",
                SimplifyNamespace("System.ComponentModel"))
        If defValue.Length > 0 _
            Then result += OutputCode.FormatCode("<§0DefaultValue(§1)>§n", SimplifyNamespace("System.ComponentModel"),
                                                 defValue)
        Return result
    End Function

    ''' <summary>
    ''' Collects the NetNames of the symbol's disposable children into one comma-separated
    ''' SetNothing6 call, and returns empty when there are none. At indentLevel 0 a trailing ": "
    ''' lets another statement follow on the same line. Otherwise the call gets indentLevel tabs and
    ''' a newline: children a and b at level 2 give two tabs, "SetNothing6(a, b)" and a newline.
    ''' </summary>
    Private Function GenerateSetNothingCode(symbol As VBSymbol, Optional indentLevel As Integer = 0) As String
        Dim DisposableChildren As New StringBuilder()
        Dim result As String = String.Empty

        For Each currSymbol In symbol.GetDisposableChildren()
            If DisposableChildren.Length > 0 Then DisposableChildren.Append(", ")
            DisposableChildren.AppendFormat(currSymbol.NetName)
        Next currSymbol

        If DisposableChildren.Length <= 0 Then Return result

        result = OutputCode.FormatCode("SetNothing6(§0)", DisposableChildren.ToString())
        Return If(indentLevel = 0, result + ": ", OutputCode.FormatCode("§0§1§n", New String(ControlChars.Tab, indentLevel),
                                                                        result))
    End Function

    ''' <summary>
    ''' In one pass over the UDT members, builds fragments for the InitializeUDT body, fixed-string
    ''' wrapper properties, FileGet/FilePut lines and Clone lines. Each is wrapped in its own region
    ''' only when non-empty, then joined with the Dispose region in a fixed order.
    ''' </summary>
    Private Function GenerateUDTInitialization(udtSymbol As VBSymbol) As String
        Dim Code = String.Empty
        Dim WrapperProperties = String.Empty
        Dim FileGetCode = String.Empty
        Dim FilePutCode = String.Empty
        Dim CloneMember = String.Empty
        Dim CloneHelperCode = String.Empty
        Dim setNothingCode As String

        Dim udtTypeName As String = ConvertSymbolType(udtSymbol, True, False, True)
        For Each currSymbol In udtSymbol.Symbols
            Dim codeName As String = currSymbol.NetName
            ' ArrayRank below zero marks a scalar member, and above zero marks an array. Rank
            ' zero, or an array flagged IsUnitializedArray, gets no initialization statement.
            ' Within each group the first matching branch wins, so a nested UDT needing
            ' initialization is constructed before any string handling is considered.
            If currSymbol.ArrayRank < 0 Then
                If currSymbol.IsUDTRequiringInitialization(_projectItem, False) Then
                    Code += OutputCode.FormatCode("§t§t§0 = New §1(True)§n", codeName,
                                                  ConvertSymbolType(currSymbol, False, True, False))
                ElseIf currSymbol.TestModifiers(SymbolModifiers.UseSystemString) Then
                    Code += OutputCode.FormatCode("§t§tm_§0 = §2.GetEmptyBuffer(§1)§n", codeName, currSymbol.FixedStringSize, Types.VB6FixedString.Name)
                    WrapperProperties += OutputCode.FormatCode(
                                        "§n§tPublic Property §0() As String" +
                                        "§n§t§tGet§n§t§t§tReturn §2.Truncate(m_§0, §1, ControlChars.NullChar)" +
                                        "§n§t§tEnd Get" +
                                        "§n§t§tSet(value As String)§n§t§t§tm_§0 = §2.Truncate(value, §1)§n§t§tEnd Set" +
                                        "§n§tEnd Property§n", currSymbol.NetName, currSymbol.FixedStringSize, Types.VB6FixedString.Name)
                ElseIf currSymbol.IsFixedString AndAlso currSymbol.TestModifiers(SymbolModifiers.UseVB6FixedStringNN) Then
                    Code += OutputCode.FormatCode("§t§t§0 = New §1()§n", codeName,
                                                  ConvertSymbolType(currSymbol, False, True, False))
                ElseIf currSymbol.IsFixedString Then
                    Code += OutputCode.FormatCode("§t§t§0 = New §1(§2)§n", codeName,
                                                  ConvertSymbolType(currSymbol, False, True, False),
                                                  currSymbol.FixedStringSize)
                ElseIf currSymbol.IsAutoInstancing AndAlso Not currSymbol.GetBooleanPragma("autonew", False) Then
                    Code += OutputCode.FormatCode("§t§t§0 = New §1§n", codeName,
                                                  ConvertSymbolType(currSymbol, False, True, False))
                ElseIf currSymbol.IsVB6Variant Then
                    Code += OutputCode.FormatCode("§t§t§0 = §1.Empty§n", codeName, Types.VB6Variant.Name)
                End If
            ElseIf currSymbol.ArrayRank > 0 AndAlso Not currSymbol.IsUnitializedArray Then
                ' VB6 array wrappers are constructed with the converted bounds. Fixed-string and
                ' UDT element arrays use GenerateCreateArrayCall. Any other array is sized with
                ' ReDim.
                If currSymbol.TestModifiers(SymbolModifiers.UseVB6Array) Then
                    Code += OutputCode.FormatCode("§t§t§0 = New §1(§2)§n", codeName,
                                                  ConvertSymbolType(currSymbol, False, True, False),
                                                  ConvertIndices(currSymbol, True, Nothing))
                ElseIf currSymbol.IsFixedString AndAlso currSymbol.TestModifiers(SymbolModifiers.UseVB6FixedStringNN) Then
                    Code += OutputCode.FormatCode("§t§t§0§1§n", codeName, GenerateCreateArrayCall(currSymbol))
                ElseIf currSymbol.IsUDTRequiringInitialization(_projectItem, True) Then
                    Code += OutputCode.FormatCode("§t§t§0§1§n", codeName, GenerateCreateArrayCall(currSymbol))
                Else
                    Code += OutputCode.FormatCode("§t§tReDim §0(§1)§n", codeName, ConvertIndices(currSymbol, False, Nothing))
                End If
            End If

            ' Arrays are copied with CloneArray6, and UDTs needing cloning and fixed strings
            ' through their own Clone. Every other member is carried only by the "Dim copy As T =
            ' Me" line. CloneHelperCode is overwritten rather than appended, so it holds the
            ' remark for the last array member.
            If currSymbol.IsArray() Then
                CloneMember += OutputCode.FormatCode("§t§tcopy.§0 = CloneArray6(§0, DeepCloning)§n", currSymbol.NetName)
                CloneHelperCode = OutputCode.FormatCode("§0§t§tConst DeepCloning As Boolean = False§n", VBWarning.GetRemarkText(currSymbol, VB6WarningID.CloneNeedsFix_2, 2))
            ElseIf currSymbol.IsUDTRequiringCloning(_projectItem) Then
                CloneMember += OutputCode.FormatCode("§t§tcopy.§0 = §0.Clone()§n", currSymbol.NetName)
            ElseIf currSymbol.IsFixedString Then
                CloneMember += OutputCode.FormatCode("§t§tcopy.§0 = §0.Clone()§n", currSymbol.NetName)
            End If

            ' FilePut writes .Value of a scalar fixed-string wrapper, while arrays and
            ' UseSystemString members are written as they are.
            Dim fixedStringGet As String =
                    If(currSymbol.FixedStringSize.Length > 0 AndAlso
                       Not currSymbol.TestModifiers(SymbolModifiers.UseSystemString) AndAlso Not currSymbol.IsArray(),
                       ".Value",
                       String.Empty)

            Dim fileArrayGet As String = String.Empty
            Dim fileStringGet As String = String.Empty
            ' The trailing arguments fill later optional positions. A dynamic array adds ", ,
            ' True". A fixed string adds ", CObj(True)" after padding to that position: a scalar
            ' fixed string gives ", , , CObj(True)", and a dynamic fixed-string array gives ", ,
            ' True, CObj(True)".
            If currSymbol.IsArray AndAlso Not currSymbol.IsStaticArray() Then fileArrayGet = ", , True"
            If currSymbol.FixedStringSize.Length > 0 Then
                If fileArrayGet.Length = 0 Then fileArrayGet = ", , "
                fileArrayGet += ", CObj(True)"
                ' With UseVB6FixedStringNN, the call becomes generic over the sized fixed-string
                ' type, formed from the type name, an underscore and the size.
                If currSymbol.TestModifiers(SymbolModifiers.UseVB6FixedStringNN) Then _
                    fileStringGet = OutputCode.FormatCode("(Of §0_§1)", Types.VB6FixedString.Name, currSymbol.FixedStringSize)
            End If

            FileGetCode += OutputCode.FormatCode("§t§t§tFileGet6§0(fileNumber, struct.§1§2)§n", fileStringGet, codeName,
                                                 fileArrayGet)
            FilePutCode += OutputCode.FormatCode("§t§tFilePut6§0(fileNumber, Me.§1§2§3)§n", fileStringGet, codeName,
                                                 fixedStringGet, fileArrayGet)
        Next currSymbol

        ' The Boolean constructor exists so that the "New T(True)" expressions used elsewhere run
        ' InitializeUDT. It is emitted only when some member needs initialization, which is why
        ' Read below checks Code.Length before using it.
        If Code.Length > 0 Then Code = OutputCode.FormatCode("§n#Region ""Inicializacao""§n" +
                                                            "§n§n§tPublic Sub New(dummyArg As Boolean)§n" +
                                                            "§t§tInitializeUDT()§n" +
                                                            "§tEnd Sub§n§n" +
                                                            "§tPublic Sub InitializeUDT()§n" +
                                                            "§0" +
                                                            "§tEnd Sub§n§n" +
                                                            "#End Region§n§n",
                                                            Code)

        If WrapperProperties.Length > 0 Then WrapperProperties = OutputCode.FormatCode(
                                                    "§n#Region ""Propriedades Wrapper""§n" +
                                                    "§n§0§n" +
                                                    "#End Region§n§n",
                                                    WrapperProperties)

        Dim fileCode = String.Empty
        ' Read builds a struct, initialized when possible, and fills each member in order. On
        ' EndOfStreamException it calls FileSetEOF6 and returns the partly filled struct. Write
        ' puts each member in the same order.
        If udtSymbol.TestModifiers(SymbolModifiers.RequiresGetPutSupport) Then
            fileCode = OutputCode.FormatCode("§n#Region ""Interface §0""§n§n" +
                                             "§tPublic Function Read(fileNumber As Integer, recordNumber As Long, arrayIsDynamic As Boolean, stringIsFixedLength As Boolean) As Object Implements §0.Read§n", Types.IVB6FileGetPut.Name)
            If Code.Length > 0 Then
                fileCode += OutputCode.FormatCode("§t§tDim struct As New §0(True)§n", udtTypeName)
            Else
                fileCode += OutputCode.FormatCode("§t§tDim struct As §0§n", udtTypeName)
            End If
            fileCode += OutputCode.FormatCode("§t§tTry§n" +
                                              "§0" +
                                              "§t§tCatch ex As §1EndOfStreamException§n" +
                                              "§t§t§t' VB6 ignores attempts to read past the end of file§n" +
                                              "§t§t§tFileSetEOF6(fileNumber)§n" +
                                              "§t§tEnd Try§n" +
                                              "§t§tReturn struct§n" +
                                              "§tEnd Function§n§n",
                                              FileGetCode, SimplifyNamespace("System.IO")) +
                        OutputCode.FormatCode("§tPublic Sub Write(fileNumber As Integer, recordNumber As Long, arrayIsDynamic As Boolean, stringIsFixedLength As Boolean) Implements §1.Write§n" +
                                              "§0" +
                                              "§tEnd Sub§n§n" +
                                              "#End Region§n§n",
                                              FilePutCode, Types.IVB6FileGetPut.Name)
        End If

        ' Level 2 indents the SetNothing6 call as a statement inside the Dispose method.
        setNothingCode = GenerateSetNothingCode(udtSymbol, 2)

        If setNothingCode.Length > 0 Then setNothingCode =
               OutputCode.FormatCode("#Region ""Interface IDisposable""§n§n" +
                                     "§tPrivate Sub Dispose() Implements System.IDisposable.Dispose§n") +
               setNothingCode +
               OutputCode.FormatCode("§tEnd Sub§n§n" +
                                     "#End Region§n§n")

        ' Clone copies the structure into copy, then overwrites the listed members. The ICloneable
        ' implementation is private and forwards to the typed Clone.
        If CloneMember.Length > 0 Then
            CloneMember = OutputCode.FormatCode("§n#Region ""Metodos Clone""§n" +
                                                "§n§tPublic Function Clone() As §0§n§2§t§tDim copy As §0 = Me§n§1§t§tReturn copy§n§tEnd Function§n§n" +
                                                "§tPrivate Function Clone_() As Object Implements System.ICloneable.Clone§n" +
                                                "§t§tReturn Me.Clone()§n§tEnd Function§n§n" +
                                                "#End Region§n§n",
                                                      udtTypeName, CloneMember, CloneHelperCode)
        End If
        ' Any fragment left empty adds nothing, so a UDT with no such members yields an empty
        ' string.
        Return Code + WrapperProperties + fileCode + setNothingCode + CloneMember
    End Function


    ''' <summary>
    ''' Emits two widening CType operators that convert between the symbol's type and the VB6
    ''' Variant type through ConvertToType and ConvertFromType. It returns empty when
    ''' SupportsVariantConversion(True) is false. Forms and user controls get Shadows on both
    ''' operators.
    ''' </summary>
    Private Function GenerateVariantConversionOperators(symbol As VBSymbol) As String
        If Not symbol.SupportsVariantConversion(True) Then Return String.Empty
        Dim enclosingItem = symbol.GetProjectItem()
        Dim shadowingQualifier = If(enclosingItem.IsForm OrElse enclosingItem.RendersAsUserControl(), "Shadows ",
                                    String.Empty)
        Return OutputCode.FormatCode("§n#Region ""Conversao para/de §2""§n" +
                                     "§n§n§tPublic Shared §1Widening Operator CType(var As §2) As §0§n" +
                                     "§t§tReturn §2.ConvertToType(Of §0)(var)§n§tEnd Operator§n§n" +
                                     "§tPublic Shared §1Widening Operator CType(obj As §0) As §2§n" +
                                     "§t§tReturn §2.ConvertFromType(Of §0)(obj)§n§tEnd Operator§n§n" +
                                     "§n#End Region§n§n",
                symbol.NetNameWithClassSuffix(Nothing), shadowingQualifier, Types.VB6Variant.Name)
    End Function


    ''' <summary>
    ''' Returns the VB6 object attribute with "&lt;project name&gt;.&lt;symbol name&gt;", brackets
    ''' removed from the symbol name. This happens only when the project is not an ActiveX EXE and
    ''' both the item and the symbol are Public; in every other case it returns empty.
    ''' </summary>
    Private Function GenerateVB6ObjectAttribute(symbol As VBSymbol) As String
        If _project.Kind <> ProjectKind.ActiveXExe AndAlso
           _projectItem.Symbol.Scope = SymbolScope.Public AndAlso
           symbol.Scope = SymbolScope.Public _
            Then Return OutputCode.FormatCode(
                "<§0(""§1.§2"")>§n", Types.VB6ObjectAttributeName, _project.Name, TranslateHelpers.DropSquareBrackets(symbol.Name))
        Return String.Empty
    End Function
End Class
