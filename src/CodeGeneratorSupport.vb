Imports System.Text
Imports System.Text.RegularExpressions
Imports VBLibrary
Imports VBLibrary.VB6Support

Partial Public Class CodeGenerator


#Region "Field variables"

#End Region


#Region "Conversão de tipos e delegates"
    ''' <summary>
    ''' Builds the declaration text for one symbol: an optional property wrapper, interop
    ''' attributes, modifiers, the name, array bounds, the As clause, and either a creation call
    ''' or a default value. It can clear AsNew and UseAutoNew on the symbol, so converting the
    ''' same symbol twice may give different text.
    ''' </summary>
    Public Function ConvertSymbol(ByVal symbol As VBSymbol, ByVal prefixText As String) As String

        Dim codeBuilder As New StringBuilder

        ' Renomeia o símbolo se o nome for igual ao de um tipo
        Dim symbolName As String = TranslateHelpers.RenameIfTypeName(symbol.NetName, False)

        ' Obtém o símbolo do tipo da variável
        Dim typeSymbol As VBSymbol = symbol.EvalTypeSymbol(_projectItem)

        ' Obtém o tipo da variável
        Dim netTypeName As String = ConvertSymbolType(symbol, False, False, False)

        ' Obtém true se a propriedade threadsafe estiver definida e for
        ' apropriado implementar o campo como sincronizado
        Dim syncThreadField As Boolean = _projectItem.Kind = ProjectItemKind.Class AndAlso
                                         symbol.GetBooleanPragma("threadsafe", False)

        ' Prevê aviso se a variável estática estiver dentro de um procedimento sincronizado
        If syncThreadField AndAlso symbol.Kind = SymbolKind.LocalVar AndAlso symbol.TestModifiers(SymbolModifiers.Static) Then
            AppendWarning(VB6WarningID.StaticLocalNotPreserved)
        End If

        ' Emite warning se UseVB6FixedStringNN modifier for inconsistente com o nome do tipo
        If symbol.TestModifiers(SymbolModifiers.UseVB6FixedStringNN) AndAlso Not Regex.IsMatch(netTypeName, "_\d+\)?$") Then
            ' ConvertSymbolType above has already set UseVB6FixedStringNN and added the size,
            ' so the type name should end in a size, as in "VB6FixedString_20" or "VB6Array(Of
            ' VB6FixedString_20)". That is why the pattern allows an optional ")".
            AppendWarning(VB6WarningID.PreferFixedStringInit, symbol.Name)
        End If


        ' Transform public fields in properties with private field backing
        If symbol.Kind = SymbolKind.ClassVar OrElse
           symbol.Kind = SymbolKind.TypeItem Then

            If Not _projectItem.Symbol.TestModifiers(SymbolModifiers.MissingAs) Then

                ' With autonew or threadsafe, the getter creates the instance on first read.
                ' The field itself is then declared Private as name_InnerField, with AsNew and
                ' UseAutoNew cleared so it is not also declared As New. The GoTo skips the
                ' autoproperty wrapper so the field is never wrapped twice.
                If Not symbol.IsArray() AndAlso symbol.IsAutoInstancing() Then
                    If symbol.GetBooleanPragma("autonew", False) OrElse syncThreadField Then
                        Dim typeNetName As String = typeSymbol.NetNameWithClassSuffix(netTypeName)
                        ' §2 is the declared type used in the signatures. §4 is the
                        ' class-suffixed name, used only after New.
                        OutputCode.AppendCode(codeBuilder,
                                    "§0Property §1() As §2§n§tGet§n§t§t' Preserve As New semantics§n§t§tIf §1§3 Is Nothing Then §1§3 = New §4()§n§t§tReturn §1§3§n§tEnd Get§n§tSet(value As §2)§n§t§t§1§3 = value§n§tEnd Set§nEnd Property§n§n",
                                    prefixText, symbolName, netTypeName, "_InnerField", typeNetName)
                        symbolName &= "_InnerField"
                        prefixText = "Private "
                        symbol.ClearModifiers(SymbolModifiers.AsNew)
                        symbol.ClearModifiers(SymbolModifiers.UseAutoNew)
                        GoTo ShowVariableDeclaration
                    End If
                End If

                If prefixText.StartsWith("Public", StringComparison.Ordinal) AndAlso
                   (symbol.GetBooleanPragma("autoproperty", False) OrElse
                    _projectItem.MustPreserveCompatibility() AndAlso symbol.Kind <> SymbolKind.TypeItem) Then
                    ' Yes, the variable shall be renamed and converted to a property
                    Dim arrayTrail As String = If(symbol.IsArray(), "()", String.Empty)
                    If symbol.ArrayRank > 1 Then
                        arrayTrail = OutputCode.FormatCode("(§0)", New String(","c, symbol.ArrayRank - 1))
                    End If
                    OutputCode.AppendCode(codeBuilder, "Public Property §0() As §1§n§tGet§n", symbolName, netTypeName & arrayTrail)
                    If Not symbol.IsArray() AndAlso symbol.IsAutoInstancing() Then
                        OutputCode.AppendCode(codeBuilder, "§t§t' Preserve As New semantics§n§t§tIf §0§1 Is Nothing Then §0§1 = New §2()§n", symbolName, "_InnerField", typeSymbol.NetNameWithClassSuffix(netTypeName))
                        symbol.ClearModifiers(SymbolModifiers.AsNew)
                        symbol.ClearModifiers(SymbolModifiers.UseAutoNew)
                    End If
                    OutputCode.AppendCode(codeBuilder, "§t§tReturn §0§2§n§tEnd Get§n§tSet(value As §1)§n§t§t§0§2 = value§n§tEnd Set§nEnd Property§n§n", symbolName, netTypeName & arrayTrail, "_InnerField")
                    If _projectItem.MustPreserveCompatibility() Then
                        OutputCode.AppendCode(codeBuilder, "' O campo foi envolvido em uma propreidade para torna-lo visível a clientes COM.§n", symbolName)
                    End If
                    symbolName &= "_InnerField"
                    prefixText = "Private "
                End If

            End If
        End If

ShowVariableDeclaration:
        ' Emite parâmetros de camada de interoperabilidade para o símbolo, caso eles existam
        If symbol.Kind = SymbolKind.TypeItem Then
            If symbol.TypeName = "String" AndAlso Not symbol.IsArray() Then
                If _projectItem.MustPreserveCompatibility() Then _
                    OutputCode.AppendCode(codeBuilder, GenerateMarshalAsAttribute("BStr", vbNullString, Nothing))

            ElseIf symbol.TypeName = "Boolean" AndAlso Not symbol.IsArray() Then
                OutputCode.AppendCode(codeBuilder, GenerateMarshalAsAttribute("VariantBool", vbNullString, Nothing))

            Else
                ' Emite parâmetros de camada de interoperabilidade para arrays de tamanho fixo
                If symbol.TestModifiers(SymbolModifiers.UseSystemString) Then

                    OutputCode.AppendCode(codeBuilder, GenerateMarshalAsAttribute("ByValTStr", symbol.FixedStringSize, Nothing))
                    OutputCode.AppendCode(codeBuilder, "Private m_§0 As String", symbol.NetName)
                    Return codeBuilder.ToString()

                ElseIf Not symbol.IsUnitializedArray() AndAlso
                  symbol.ArrayRank > 0 AndAlso Not symbol.TestModifiers(SymbolModifiers.UseVB6Array) Then

                    Dim arrayElementsCount As String = String.Empty
                    Dim separator As String = String.Empty
                    ' ArrayIndices holds lower and upper bounds in pairs. The loop reads index
                    ' + 1, so the count must be even.
                    Dim indices As VBArgument() = symbol.ArrayIndices()
                    For index As Integer = 0 To indices.Length - 1 Step 2
                        Dim lbound As String = ConvertExpression(indices(index), ArgumentKind.Scalar)
                        Dim ubound As String = ConvertExpression(indices(index + 1), ArgumentKind.Scalar)
                        If IsNumeric(lbound) AndAlso IsNumeric(ubound) Then
                            ' With numeric bounds the element count is computed now: (1 To 10,
                            ' 0 To 4) gives "10 * 5". Otherwise an expression is emitted, such
                            ' as "(N + 1 - (1))".
                            arrayElementsCount &= OutputCode.FormatCode("§0§1", separator, CInt(ubound) - CInt(lbound) + 1)
                        Else
                            arrayElementsCount &= OutputCode.FormatCode("§0(§1 + 1 - (§2))", separator, ubound, lbound)
                        End If
                        separator = " * "
                    Next

                    OutputCode.AppendCode(codeBuilder, GenerateMarshalAsAttribute("ByValArray", arrayElementsCount, symbol))
                End If
            End If
        End If

        If syncThreadField AndAlso symbol.Kind = SymbolKind.ClassVar Then
            OutputCode.AppendCode(codeBuilder, "<ThreadStatic()>§n")
        End If

        ' Adiciona um modificador caso ele seja especificado
        If prefixText IsNot Nothing Then codeBuilder.Append(prefixText)

        ' Adiciona o modificador WithEvents para os símbolos que o utilizem
        If symbol.TestModifiers(SymbolModifiers.WithEvents) Then
            If symbol.IsGdiFont() Then
                AppendWarning(VB6WarningID.FontCantBeDeclaredWithEvents, symbol.Name)
            Else
                codeBuilder.Append("WithEvents ")
            End If
        End If

        ' Renderiza atributos personalizados, se houver
        If symbol.Kind = SymbolKind.Parameter Then codeBuilder.Append(GenerateCustomAttributes(symbol, True))

        ' Adiciona o modificador Optional para o símbolo que o exiba
        If symbol.IsOptionalParameter Then codeBuilder.Append("Optional ")

        ' Verifica o uso de Variant como Object
        If symbol.IsVB6VariantRenderedAsObject Then
            symbolName = TranslateHelpers.DropSquareBrackets(symbolName) & "_Param"
            netTypeName = "Object"

            If Not symbol.RendersAsByVal Then
                AppendWarning(VB6WarningID.ParamsShadowVariableHidesOtherNames, symbol.NetName)
            End If
        End If

        ' Adiciona a palavra-chave ParamArray se necesário
        If symbol.TestModifiers(SymbolModifiers.ParamArray) Then
            codeBuilder.Append("ParamArray ")
        ElseIf Not symbol.RendersAsByVal AndAlso symbol.Kind = SymbolKind.Parameter Then
            codeBuilder.Append("ByRef ")
        End If
        codeBuilder.Append(symbolName)

        ' Emite inicializadores em uma definição de array
        Dim initializer As String = ConvertIndices(symbol, False, Nothing)

        If symbol.IsArray AndAlso Not symbol.TestModifiers(SymbolModifiers.UseVB6Array) Then
            If symbol.Kind = SymbolKind.TypeItem Then
                ' Every character except commas is removed, so a two-dimensional record field
                ' becomes "(,)". The element count is carried by the ByValArray attribute
                ' instead.
                OutputCode.AppendCode(codeBuilder, "(§0)", Regex.Replace(initializer, "[^,]", String.Empty))

            ElseIf symbol.IsArrayRequiringInitialization(_projectItem, False) AndAlso symbol.ArrayRank() > 0 Then
                ' Only the rank is declared here. The bounds are supplied by
                ' GenerateCreateArrayCall below.
                OutputCode.AppendCode(codeBuilder, "(§0)", New String(","c, symbol.ArrayRank() - 1))

            Else
                OutputCode.AppendCode(codeBuilder, "(§0)", initializer)
            End If
        End If

        ' Abaixo desta linha existe a obscura lógica que determina se um
        ' campo necessita ser inicializado explicitamente
        Dim initializeField As Boolean = False

        If Not symbol.IsKindOf(SymbolKind.Parameter, SymbolKind.TypeItem) Then
            If symbol.TestModifiers(SymbolModifiers.UseVB6Array) Then
                initializeField = Not symbol.IsUnitializedArray()

            ElseIf symbol.IsAutoInstancing() AndAlso Not symbol.TestModifiers(SymbolModifiers.UseAutoNew) Then
                ' Do not initialize arrays here
                initializeField = Not symbol.IsArray()

            ElseIf symbol.IsFixedString AndAlso Not symbol.TestModifiers(SymbolModifiers.UseVB6FixedStringNN) Then
                ' Emite redefinição de comprimento de strings VB6FixedString
                initializeField = True
                ' A fixed string with no size in its type name gets the length through the
                ' constructor: a size of 20 gives "As New VB6FixedString(20)".
                netTypeName &= OutputCode.FormatString("(§0)", symbol.FixedStringSize)

            ElseIf symbol.IsUDTRequiringInitialization(_projectItem) Then
                ' Generate the appropriate constructor for auto-initialized UDTs.
                initializeField = True
                ' UDTs that need initialization are created through their constructor that
                ' takes a Boolean, as "New T(True)".
                netTypeName &= "(True)"
            End If
        End If

        ' Usa o nome do tipo com sufixo de classe, se necessário
        If typeSymbol.TestModifiers(SymbolModifiers.UseClassSuffix) AndAlso
           symbol.Kind <> SymbolKind.Parameter Then
            If initializeField OrElse symbol.TestModifiers(SymbolModifiers.UseAutoNew) OrElse symbol.IsArray() Then
                ' The type has been renamed, so let's fix the netTypeName
                ' if the SetType pragma is not present.
                If symbol.SearchPragma("settype") Is Nothing Then
                    netTypeName = typeSymbol.NetNameWithClassSuffix(netTypeName)
                End If
            End If
        End If

        codeBuilder.Append(" As ")
        If initializeField Then codeBuilder.Append("New ")
        codeBuilder.Append(netTypeName)

        ' VB6Array fields that are initialized get their bounds as constructor arguments, as
        ' "As New VB6Array(Of T)(bounds)".
        If symbol.Kind <> SymbolKind.TypeItem AndAlso
           symbol.Kind <> SymbolKind.Parameter AndAlso
           symbol.TestModifiers(SymbolModifiers.UseVB6Array) AndAlso initializeField <> False Then
            OutputCode.AppendCode(codeBuilder, "(§0)", initializer)

        ElseIf initializeField AndAlso symbol.IsGdiFont() Then
            codeBuilder.Append("(""Arial"", 8)")
        End If

        ' Se o símbolo for uma constante ou um parâmetro opcional, determina o valor a ser usado.
        If symbol.Kind <> SymbolKind.Const AndAlso Not symbol.IsOptionalParameter Then
            If symbol.Kind <> SymbolKind.TypeItem AndAlso
              initializer.Length > 0 AndAlso symbol.IsArrayRequiringInitialization(_projectItem, False) Then

                ' Pairs with the rank-only declaration above, which leaves the array without
                ' bounds until this call.
                OutputCode.AppendCode(codeBuilder, GenerateCreateArrayCall(symbol))
            End If

        Else
            ' Constantes e parâmetros opcionais exigem um valor de inicialização. Use o valor
            ' do símbolo ou uma inicialização tradicional baseada no tipo.

            Dim defaultValue As String = TranslateHelpers.DropTrailingChar(symbol.Value.ToString)

            If String.IsNullOrEmpty(defaultValue) Then
                If symbol.Kind = SymbolKind.Parameter AndAlso symbol.IsVariant Then
                    ' Valor padrão para os parâmetros Variant
                    defaultValue = "MissingValue6"

                Else
                    ' Valor padrão do tipo
                    defaultValue = symbol.GetDefaultValue(codeBuilder.ToString(), False)
                End If

            Else
                Dim dateValue As Double = 0.0R
                ' A Date constant held as a double is rendered as a date literal. Zero maps to
                ' EmptyDate6. Other values are written month first, as VB date literals
                ' require, and anything below whole seconds is dropped.
                If symbol.TypeName = "Date" AndAlso Double.TryParse(defaultValue, dateValue) Then
                    ' Constantes de data exigem sintaxe especial
                    If CDbl(defaultValue) = 0.0R Then
                        defaultValue = "EmptyDate6"
                    Else
                        Dim vb6Date As DateTime = DoubleToDate6(CDbl(defaultValue))
                        defaultValue = OutputCode.FormatCode("#§0/§1/§2 §3:§4:§5#", vb6Date.Month, vb6Date.Day, vb6Date.Year, vb6Date.Hour, vb6Date.Minute, vb6Date.Second)
                    End If

                ElseIf (Not ParseHelpers.IsLiteralValue(defaultValue)) Then
                    ' Use this function to eval constant expressions, ie, Const EmptyDate = 2415018.5 + 25569
                    defaultValue = VBArgument.ConvertConstantExpression(defaultValue, _projectItem)

                ElseIf defaultValue.StartsWithChar("&"c) Then
                    ' Constants that evaluate to integers as defined with & prefixes have
                    ' a different value in .NET, so always suffix them with either "I" or "S"
                    ' to keep the VB6 values.
                    defaultValue = Functions.DeleteSuffix(defaultValue, "%", "&")

                    ' The suffix follows the declared type: "&H8000" declared Short becomes
                    ' "&H8000S". Types other than Short and Integer get no suffix.
                    If netTypeName = "Short" Then
                        defaultValue &= "S"
                    ElseIf netTypeName = "Integer" Then
                        defaultValue &= "I"
                    End If

                ElseIf Functions.IsAnyOf(defaultValue, "Empty", "Null") Then
                    ' "Empty" and "Null" become Empty6 and Null6. For parameters they become
                    ' MissingEmpty6 and MissingNull6.
                    defaultValue &= "6"
                    If symbol.Kind = SymbolKind.Parameter Then defaultValue = "Missing" & defaultValue
                End If
            End If

            ' Acrescenta o valor da constante
            codeBuilder.Append(" = ").Append(defaultValue)
        End If

        Return codeBuilder.ToString
    End Function

    ''' <summary>
    ''' The prefix applies only to the first symbol. Later symbols get an empty prefix, so
    ''' "Private a, b" shares one modifier. An empty collection returns the text of an empty
    ''' builder.
    ''' </summary>
    Public Function ConvertSymbolList(ByVal symbols As VBSymbolCollection, ByVal prefixText As String) As String
        Dim codeBuilder As New StringBuilder
        For Each symbol As VBSymbol In symbols
            If codeBuilder.Length > 0 Then codeBuilder.Append(", ")
            codeBuilder.Append(ConvertSymbol(symbol, prefixText))
            prefixText = String.Empty
        Next
        Return TranslateHelpers.GetSBString(codeBuilder)
    End Function

    ''' <summary>
    ''' Converts a symbol's type to its VB.NET type name. Calling it has side effects that the
    ''' rest of the file depends on: it may set UseVB6FixedStringNN or UseAutoNew, clear
    ''' UseAutoNew, add a size to FixedLengthStringSizes and add a DLL reference to the project.
    ''' </summary>
    Public Function ConvertSymbolType(ByVal symbol As VBSymbol,
                                      Optional ByVal symbolIsType As Boolean = False,
                                      Optional ByVal followsNewOperator As Boolean = False,
                                      Optional ByVal suppressAliasReplacement As Boolean = False) As String

        Dim typeSymbol As VBSymbol = symbol
        If Not symbolIsType Then
            ' For IEnumerator definitions
            If _projectItem.NewEnumMember = symbol.Name Then
                Return "IEnumerator"
            End If

            ' Figure out the symbol type
            typeSymbol = symbol.EvalTypeSymbol(_projectItem)
        End If

        If Not symbolIsType AndAlso
           symbol.TypeName = "Control" AndAlso
           symbol.IsKindOf(SymbolKind.Parameter, SymbolKind.Function, SymbolKind.Property) Then
            ' A Control typed parameter, function or property keeps the name "Control" in
            ' these cases: its owner implements an interface, its owner handles an event, or
            ' its owner's class renders as an interface or callback delegate.
            Dim ownerSymbol As VBSymbol = If(symbol.Kind = SymbolKind.Parameter, symbol.Parent, symbol)
            Dim sourceName As String = Nothing
            If _projectItem.FindInterfaceName(ownerSymbol, sourceName) IsNot Nothing Then Return symbol.TypeName
            sourceName = Nothing
            If _projectItem.FindEventSourceName(ownerSymbol, sourceName, True) IsNot Nothing Then Return symbol.TypeName
            If ownerSymbol.Parent IsNot Nothing AndAlso ownerSymbol.Parent.GetProjectItem() IsNot Nothing Then
                Dim renderMode As ClassRenderMode = ownerSymbol.Parent.GetProjectItem().RenderMode
                If renderMode = ClassRenderMode.Interface OrElse renderMode = ClassRenderMode.CallBackDelegate Then
                    Return symbol.TypeName
                End If
            End If
        End If

        ' Obtém o tipo .NET do símbolo e normaliza o caso de tipos com e sem referência
        Dim netTypeName As String = typeSymbol.NetName
        ' Private types, and ByrefString types owned by another container, are qualified with
        ' their owning item's name, as "Owner.TypeName".
        If Not symbolIsType AndAlso (typeSymbol.Scope = SymbolScope.Private OrElse
                typeSymbol.TestModifiers(SymbolModifiers.ByrefString) AndAlso typeSymbol.Parent IsNot Nothing AndAlso typeSymbol.Parent IsNot _projectItem.Symbol) Then
            Dim representedType As String = typeSymbol.GetProjectItemSymbol().NetNameWithClassSuffix(Nothing)
            netTypeName = OutputCode.FormatCode("§0.§1", representedType, netTypeName)
        End If

        ' Verifica se o tipo deve ser trocado (pragma changetype)
        Dim scopeOfUsage As VBSymbol = _projectItem.PeekSymbol()
        If scopeOfUsage IsNot Nothing Then
            Dim changeTypePragma As VBPragma = scopeOfUsage.SearchPragma("changetype", netTypeName)
            If changeTypePragma IsNot Nothing Then
                Return changeTypePragma.Arguments(1)
            End If
        End If

        If TypeOf typeSymbol.Value Is Type Then
            ' Fetch the type name of a .NET type and perfom metadata translation
            Dim netType As Type = CType(typeSymbol.Value, Type)
            _project.EnsureDllIsReferenced(netType)

            ' Nested .NET types use "+" in FullName: "Outer+Inner" becomes "Outer.Inner". A
            ' VB6Translate MemberName then replaces the whole name.
            netTypeName = netType.FullName.Replace("+"c, "."c)
            Dim translateAttr As VB6TranslateAttribute = Functions.GetCustomAttribute(Of VB6TranslateAttribute)(netType)
            If translateAttr IsNot Nothing AndAlso Not String.IsNullOrEmpty(translateAttr.MemberName) Then
                netTypeName = translateAttr.MemberName
            End If

        ElseIf Not typeSymbol.IsInProject(_project) Then
            ' Use a qualified name if we're referring a type in another project
            netTypeName = CType(typeSymbol.GetProjectSymbol().Value, VBProject).NetName & "." & netTypeName

        ElseIf typeSymbol.Kind = SymbolKind.Type AndAlso typeSymbol.Scope = SymbolScope.Private AndAlso _project.PublicTypes(typeSymbol.Name) IsNot Nothing Then
            ' Renderize um tipo privado com o mesmo nome de um tipo público como
            ' NetName_Private
            netTypeName &= "_Private"

        ElseIf typeSymbol.Kind = SymbolKind.Type AndAlso _project.DeclareSymbols(typeSymbol.Name) IsNot Nothing Then
            ' Renderiza um tipo UDT como nome UDT para evitar conflito com campos ou locais
            netTypeName &= "UDT"
        End If

        If netTypeName.StartsWith("System.", StringComparison.Ordinal) Then
            Select Case netTypeName
                Case "System.Int16" : netTypeName = "Short"
                Case "System.Int32" : netTypeName = "Integer"
                Case "System.DateTime" : netTypeName = "Date"
                ' Substring(7) strips "System.", so "System.Double" gives "Double". Other
                ' System names are left as they are.
                Case "System.Byte", "System.Boolean", "System.Single",
                     "System.Double", "System.Decimal", "System.String", "System.Object"
                    netTypeName = netTypeName.Substring(7)
                Case "System.Windows.Forms.Control"
                    ' Control maps to "Control" only for parameters, functions and properties,
                    ' matching the rule above. Everything else becomes Object.
                    netTypeName = If(Not symbolIsType AndAlso symbol.IsKindOf(SymbolKind.Parameter, SymbolKind.Function, SymbolKind.Property), "Control", "Object")
            End Select
        ElseIf netTypeName <> TranslateHelpers.DropLibraryNamespace(netTypeName) Then
            netTypeName = TranslateHelpers.DropLibraryNamespace(netTypeName)
        Else
            netTypeName = SpecialRulesManager.RenameType(netTypeName)
        End If

        If symbol.IsFixedString() Then
            netTypeName = Types.VB6FixedString.Name

            ' Emite o comprimento de uma string de comprimento fixo quando ele é conhecido
            Dim strMaxCharsText As String = symbol.GetTextPragma("setstringsize", String.Empty)
            If strMaxCharsText.Length = 0 AndAlso symbol.IsArray Then strMaxCharsText = symbol.FixedStringSize

            If strMaxCharsText.Length > 0 Then
                symbol.SetModifiers(SymbolModifiers.UseVB6FixedStringNN)
                If Not IsNumeric(strMaxCharsText) Then
                    strMaxCharsText = VBArgument.EvaluateAndRender(strMaxCharsText, _projectItem, ArgumentKind.Scalar, False)
                End If
                ' A size of 20 gives "VB6FixedString_20". A size that evaluates to a
                ' non-numeric value is appended but not recorded.
                netTypeName &= "_" & strMaxCharsText

                ' Save the string length for later processing
                If IsNumeric(strMaxCharsText) AndAlso Not _project.FixedLengthStringSizes.Contains(strMaxCharsText) Then
                    ' Each numeric size is recorded once.
                    _project.FixedLengthStringSizes.Add(strMaxCharsText)
                End If
            End If
        End If

        ' Substitui pelo alias, se houver
        If Not suppressAliasReplacement Then
            Dim aliasName As String = typeSymbol.GetAliasName()
            If Not String.IsNullOrEmpty(aliasName) Then netTypeName = aliasName
        End If

        ' Handle type characters by fetching inferred type
        If Not symbolIsType Then netTypeName = symbol.EvalInferredTypeName(_projectItem, netTypeName)
        netTypeName = symbol.GetNetTypeName(netTypeName)

        ' Em uma declaração de new, adicione o sufixo de classe se for apropriado
        If followsNewOperator AndAlso Not typeSymbol.IsExternal Then netTypeName = typeSymbol.NetNameWithClassSuffix(netTypeName)

        ' ConvertSymbol tests UseAutoNew after this call, so this must run first.
        If symbol.IsKindOf(SymbolKind.LocalVar, SymbolKind.ClassVar) AndAlso
           symbol.IsAutoInstancing() AndAlso symbol.GetBooleanPragma("autonew", False) Then
            symbol.SetModifiers(SymbolModifiers.UseAutoNew)
        End If

        ' The prefix is built from the generic type name: "VB6Array`1" becomes "VB6Array(Of ".
        ' Names that are already wrapped skip array handling so they are not wrapped twice.
        If netTypeName.StartsWith(GetType(VB6Array(Of Integer)).Name.Replace("`1", "(Of "), StringComparison.Ordinal) Then
            GoTo RenderTypeName
        End If

        If netTypeName.StartsWith(GetType(VB6ArrayNew(Of Integer)).Name.Replace("`1", "(Of "), StringComparison.Ordinal) Then
            GoTo RenderTypeName
        End If

        ' ParamArray is a VB6Array(Of T) array, so don't treat it as a plain array
        If symbol.IsArray AndAlso Not symbol.TestModifiers(SymbolModifiers.ParamArray) Then

            If Not symbol.TestModifiers(SymbolModifiers.UseVB6Array) Then
                If symbol.IsFunctionOrProperty() Then
                    Dim rank As Integer = Math.Max(symbol.GetArrayRankPragma(), 1)
                    netTypeName &= OutputCode.FormatCode("(§0)", New String(","c, rank - 1))
                End If

            Else
                ' Use the VB6Array class to allow redimensioning
                Select Case symbol.Kind
                    Case SymbolKind.Function, SymbolKind.Property, SymbolKind.PropertyGet,
                         SymbolKind.TypeItem, SymbolKind.ClassVar, SymbolKind.LocalVar, SymbolKind.Parameter
                        Dim baseClassName As String = GetType(VB6Array(Of Integer)).Name
                        ' Element types that must be created per element use VB6ArrayNew.
                        If symbol.IsFixedString() OrElse symbol.TestModifiers(SymbolModifiers.UseAutoNew) OrElse symbol.IsUDTRequiringInitialization(_projectItem, True) Then
                            ' A special VB6Array call for UDTs requiring arrays initialization
                            baseClassName = GetType(VB6ArrayNew(Of Integer)).Name
                        End If
                        baseClassName = baseClassName.Substring(0, baseClassName.IndexOf("`"c))
                        netTypeName = OutputCode.FormatCode("§0(Of §1)", baseClassName, netTypeName)
                End Select

                ' Elimina o modificador UseAutoNew quando UseVB6Array estiver em uso
                symbol.ClearModifiers(SymbolModifiers.UseAutoNew)
            End If
        End If

RenderTypeName:
        Return DropImportedNamespace(netTypeName)
    End Function

    ' Se o espaço de nomes de um nome de tipo determinado foi importado,
    ' elimina o namespace do texto renderizado.
    Private Function DropImportedNamespace(ByVal typeName As String) As String
        ' A name with no dot, or with a dot only at position 0, is returned unchanged. Only
        ' the full prefix before the last dot is looked up: "System.Drawing.Font" loses its
        ' namespace only if "System.Drawing" itself is imported.
        Dim lastDotPos As Integer = typeName.LastIndexOf("."c)
        If lastDotPos > 0 Then
            Dim libraryName As String = typeName.Substring(0, lastDotPos)
            If _projectItem.ImportedNamespaces.ContainsKey(libraryName) Then
                typeName = typeName.Substring(lastDotPos + 1)
            End If
        End If
        Return typeName
    End Function
#End Region


#Region "Emissão de código e delegates"
    ' Emite o texto no código gerado, comentando-o se o bloco atual estiver em modo de comentário
    Private Sub EmitCode(ByVal text As String, ByVal ParamArray args() As Object)
        ' Nothing is written when output is Off or the block mode is MigrationMode.On. In remark
        ' mode the text is formatted before the comment prefix is added.
        If _outputMode <> MigrationMode.Off AndAlso _currentBlockRemoveMode <> MigrationMode.On Then
            If _outputMode = MigrationMode.Remarks OrElse _currentBlockRemoveMode = MigrationMode.Remarks OrElse _remarkMethodBody Then
                text = OutputCode.FormatCode(text, args)
                text = PrefixIgnored(text, True, True)
            End If
            OutputCode.AppendCode(_codeBuilder, _codeIndentLevel, text, args)
            ' Tracks a trailing ": " so that pending warnings start on a new line instead of
            ' joining a colon-separated statement.
            _pendingColonDelimiter = text.EndsWith(": ", StringComparison.Ordinal)
        End If
    End Sub

    ' ---------------------------------------------------------------------------------
    ' Gera delegates para procedimentos usados como campos de chamada de retorno
    ' ---------------------------------------------------------------------------------
    Private Sub EmitDelegateDefinitions()
        If _projectItem.DelegateMethods.Count = 0 Then Return

        EmitCode("§t' Lista de delegates usados para métodos callback§n")
        For Each curSym As VBSymbol In _projectItem.DelegateMethods
            Dim scope As String = If(curSym.Scope = SymbolScope.Private, "Private", "Public")
            Dim returnClause As String = String.Empty
            If curSym.IsFunction Then returnClause = " As " & ConvertSymbolType(curSym, False, False, False)
            ' The enum member name of Kind is written as the keyword, so SymbolKind.Function
            ' gives "Delegate Function". Any scope other than Private renders as Public.
            EmitCode("§t§4 Delegate §0 §1(§2)§3§n", curSym.Kind.ToString(), curSym.NetName, ConvertSymbolList(curSym.Parameters, Nothing), returnClause, scope)
        Next
        EmitCode("§n")
    End Sub
#End Region


#Region "Helpers for code modification"
    ' If _pendingWarnings is not empty, adds it in the current code position
    Private Sub EmitPendingWarnings(ByVal outputText As String)

        ' The icon warning is settled against the next output text. Text that converts with
        ' IconToBitmap6( or .ToBitmap needs no warning. The flag is cleared either way.
        If _pendingIconWarning Then
            If Not Regex.IsMatch(outputText, "(\bIconToBitmap6\()|(\.ToBitmap\b)", RegexOptions.IgnoreCase) Then
                AppendWarning(VB6WarningID.IconHasMultipleSizes)
            End If
            _pendingIconWarning = False
        End If

        ' Warnings are written only in output mode MigrationMode.On for a statement that is neither
        ' ignored nor remarked. Otherwise they are discarded, because the buffer is always emptied.
        If _pendingWarnings.Length > 0 Then
            If _outputMode = MigrationMode.On AndAlso Not _ignoreNextStatement AndAlso Not _remarkMethodBody Then
                If _pendingColonDelimiter Then EmitCode("§n")
                EmitCode(_pendingWarnings.ToString())
            End If
            _pendingWarnings.Length = 0
        End If
    End Sub
#End Region


#Region "Inline assignments and default properties"
    ' ---------------------------------------------------------------------------------
    ' Look for an assignment of a constant enumeration value before statIndex.
    ' if excludeTheStatement is true, the function excludes also the statement
    ' at statIndex, otherwise it stops at statIndex - 1
    ' ---------------------------------------------------------------------------------
    Private Function FindConstantAssignment(ByVal statIndex As Integer, ByVal symbol As VBSymbol, ByVal excludeTheStatement As Boolean) As String
        Dim literalValue As String = String.Empty
        Try
            literalValue = FindConstantAssignmentCore(statIndex, symbol, excludeTheStatement)
        Catch
        End Try

        ' The scan may have added warnings. They stay only when the value found moves into the
        ' declaration, where they still apply; otherwise they belong to no emitted code.
        If String.IsNullOrEmpty(literalValue) OrElse Not excludeTheStatement Then
            _needGetDefaultMember.Clear()
            _pendingWarnings.Length = 0
            _pendingIconWarning = False
        End If
        Return literalValue
    End Function ' FindConstantAssignment
#End Region

End Class
