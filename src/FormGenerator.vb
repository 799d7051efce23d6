Imports System.Text
Imports System.Text.RegularExpressions
Imports VBLibrary
Imports VBLibrary.FileFormats
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Linq

Public Class FormGenerator

    Private ReadOnly _component As VBComponent
    ''' <summary>
    ''' Full name of the generic control-array type with its arity suffix cut off, so generated code
    ''' can append "(Of T)" itself; for example a name ending in "VB6ControlArray`1" is stored
    ''' ending in "VB6ControlArray".
    ''' </summary>
    Private ReadOnly _controlArrayClassName As String
    ''' <summary>
    ''' DataEnvironment instance names that bound child controls refer to. GenerateFormCode fills
    ''' this without duplicates before GenerateWinFormCode emits their creation lines and before the
    ''' field declarations are written.
    ''' </summary>
    Private ReadOnly _dataEnvironments As New List(Of String)
    ''' <summary>
    ''' Bytes of the item's resource file, handed to binary-property replacement and to every
    ''' support object through ControlSupportInfo.
    ''' </summary>
    Private ReadOnly _fileBytes As Byte()
    Private ReadOnly _keepObsoleteProperties As Boolean
    Private ReadOnly _project As VBProject
    Private ReadOnly _projectItem As VBProjectItem
    Private ReadOnly _resources As ResourceDictionary
    Private ReadOnly _solution As VBSolution
    Private ReadOnly _symbol As VBSymbol
    ''' <summary>
    ''' Not ReadOnly because it is only assigned near the end of PrepareFormGeneration; it stays
    ''' Nothing until then, so GenerateWinFormCode and GenerateControlVariables depend on that call
    ''' having run first.
    ''' </summary>
    Private _allComponents As List(Of VBComponent)

    Public Sub New(projectItem As VBProjectItem)
        _projectItem = projectItem
        _project = _projectItem.Project
        _solution = _projectItem.Solution
        _component = _projectItem.Component
        _resources = _projectItem.Resources
        _symbol = _projectItem.Symbol
        _fileBytes = _projectItem.ResourceFileBytes
        _controlArrayClassName = GetType(VB6ControlArray(Of VB6Label)).FullName
        ' The backtick always appears in the name of an open generic type, so IndexOf finds it and
        ' Remove drops the "`1" suffix.
        _controlArrayClassName = _controlArrayClassName.Remove(_controlArrayClassName.IndexOf("`"c))
        _keepObsoleteProperties = _projectItem.Symbol.GetBooleanPragma("keepobsoleteproperties", False)
    End Sub

    Private Function AddPropertiesByPragmas(comp As VBComponent) As List(Of String)
        Dim addedProperties As New List(Of String)()
        If (comp.Symbol IsNot Nothing) AndAlso (comp.Symbol.PragmaCount > 0) Then
            For Each pragma As VBPragma In comp.Symbol.Pragmas
                If Functions.EqualStrings(pragma.Name, "writeproperty") Then
                    Dim propName As String = pragma.Arguments(0)
                    Dim propValue As String = pragma.Arguments(1)
                    comp.SetProperty(propName, propValue)
                    addedProperties.Add(propName)
                End If
            Next
        End If
        Return addedProperties
    End Function

    ''' <summary>
    ''' Reads the DefaultPropertyValues text of the component's VB6 object attribute as
    ''' comma-separated name=value pairs. For "A=1,B=2", A and B are added as the strings "1" and
    ''' "2", but only when the component has no value yet and the name is not excluded, so real
    ''' designer values and exclusions always win.
    ''' </summary>
    Private Sub AssignDefaultPropertyValues(comp As VBComponent)
        Dim objectAttribute = ParseHelpers.GetVB6ObjectAttribute(comp.NetType, comp.NetWrapperType)
        If (objectAttribute IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(objectAttribute.DefaultPropertyValues)) Then
            For Each vals As String In Split(objectAttribute.DefaultPropertyValues, ",")
                Dim tokens As String() = Split(vals, "=")
                Dim propName As String = tokens(0)
                Dim propValue As String = tokens(1)
                If (Not comp.Properties.ContainsKey(propName)) AndAlso (Not comp.ExcludedProperties.Contains(propName)) Then
                    comp.Properties.Add(propName, propValue)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Decides whether the field generated for a control needs Shadows. It looks up instance
    ''' members of the form's base .NET type with the same name, ignoring case and including
    ''' non-public ones. It returns True only when the first match is public or protected, so a
    ''' derived class would see it. Properties are judged by their first accessor and events by
    ''' their add method. Other member kinds, no match, or an exception while inspecting all give
    ''' False.
    ''' </summary>
    Private Function CheckRequiresShadows(memberName As String) As Boolean
        Dim memberInfos As MemberInfo() = _component.NetType.GetMember(memberName, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If memberInfos.Length <> 0 Then
            Dim member As MemberInfo = memberInfos(0)
            Try
                If TypeOf member Is PropertyInfo Then
                    Dim propInfo As PropertyInfo = CType(member, PropertyInfo)
                    Dim accessor As MethodInfo = propInfo.GetAccessors(True)(0)
                    Return accessor.IsPublic OrElse accessor.IsFamily
                ElseIf TypeOf member Is MethodInfo Then
                    Dim method As MethodInfo = CType(member, MethodInfo)
                    Return method.IsPublic OrElse method.IsFamily
                ElseIf TypeOf member Is EventInfo Then
                    Dim evt As EventInfo = CType(member, EventInfo)
                    Dim method As MethodInfo = evt.GetAddMethod(True)
                    Return method.IsPublic OrElse method.IsFamily
                End If
            Catch
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sort comparer on the VB6 Top property; a component with no Top gets Single.MinValue and
    ''' therefore sorts before all others.
    ''' </summary>
    Private Function CompareControlsOnTopProperty(x As VBComponent, y As VBComponent) As Integer
        Dim topX As Single = x.GetPropertyValue(Of Single)("Top", Single.MinValue)
        Dim topY As Single = y.GetPropertyValue(Of Single)("Top", Single.MinValue)
        Return topX.CompareTo(topY)
    End Function

    ''' <summary>
    ''' Creates a support object through its parameterless constructor; the type must derive from
    ''' VB6ObjectSupportBase or the cast throws.
    ''' </summary>
    Private Function CreateSupportObject(ty As Type) As VB6ObjectSupportBase
        Return CType(Activator.CreateInstance(ty), VB6ObjectSupportBase)
    End Function

    ''' <summary>
    ''' Returns the evaluated type symbol of the component. When that is Nothing and the component
    ''' is the form itself, the form's own symbol is used instead. A component with no symbol yields
    ''' Nothing.
    ''' </summary>
    Private Function EnsureComponentTypeSymbol(comp As VBComponent) As VBSymbol
        Dim compTypeSymb As VBSymbol = Nothing
        If comp.Symbol IsNot Nothing Then
            compTypeSymb = comp.Symbol.EvalTypeSymbol(_projectItem)
            If (compTypeSymb Is Nothing) AndAlso (comp.Symbol Is _projectItem.Symbol) Then
                compTypeSymb = comp.Symbol
            End If
        End If
        Return compTypeSymb
    End Function

    ''' <summary>
    ''' GetProperties lists only public properties, so only public ones carrying an Obsolete
    ''' attribute, directly or inherited, are added to the exclusions.
    ''' </summary>
    Private Sub ExcludeObsoleteProperties(comp As VBComponent, objectType As Type)
        For Each propInfo As PropertyInfo In objectType.GetProperties()
            If propInfo.IsDefined(Types.ObsoleteAttribute, True) Then
                comp.ExcludedProperties.Add(propInfo.Name)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recursively writes the lines that attach each child to its parent. Controls go into
    ''' Controls, children of the main menu into Items, and children of a menu into DropDownItems. A
    ''' non-control child under any other parent is skipped together with all of its descendants.
    ''' Controls with a nonzero Align are held back and added after the rest, in Top order.
    ''' </summary>
    Private Sub GenerateAddChildControls(code As StringBuilder, comp As VBComponent)
        Dim alignedControls As New List(Of VBComponent)()
        For Each subComp As VBComponent In comp.Components
            If subComp.IsControl AndAlso subComp.GetPropertyValue(Of Integer)("Align", 0) <> 0 Then
                alignedControls.Add(subComp)
            ElseIf subComp.IsControl Then
                ' In these templates §0, §1 and so on take the arguments that follow in order,
                ' while §t and §n give the indentation and the line breaks.
                OutputCode.AppendCode(code, "§t§t§0.Controls.Add(Me.§1)§n", comp.GetNetName, subComp.NetName)
                GenerateAddChildControls(code, subComp)
            ElseIf comp.NetType Is Types.VB6MainMenu Then
                OutputCode.AppendCode(code, "§t§t§0.Items.Add(Me.§1)§n", comp.GetNetName, subComp.NetName)
                GenerateAddChildControls(code, subComp)
            ElseIf comp.NetType Is Types.VB6Menu Then
                OutputCode.AppendCode(code, "§t§t§0.DropDownItems.Add(Me.§1)§n", comp.GetNetName, subComp.NetName)
                GenerateAddChildControls(code, subComp)
            End If
        Next
        ' Held-back aligned controls are added last and sorted by Top, so their relative order no
        ' longer depends on their order in the source.
        alignedControls.Sort(AddressOf CompareControlsOnTopProperty)
        For Each subComp As VBComponent In alignedControls
            OutputCode.AppendCode(code, "§t§t§0.Controls.Add(Me.§1)§n", comp.GetNetName, subComp.NetName)
            GenerateAddChildControls(code, subComp)
        Next
    End Sub

    ''' <summary>
    ''' Declares one public field per control array, typed by the element type of its first
    ''' component. A separator type is replaced by the menu type so the field matches the
    ''' constructor call in InitializeComponents, which skips separators. Arrays made only of
    ''' separators are already removed from ControlArrays at that point, because this runs
    ''' afterwards.
    ''' </summary>
    Private Sub GenerateControlArrayVariables(sb As StringBuilder)
        For Each kvp As KeyValuePair(Of String, List(Of VBComponent)) In _projectItem.ControlArrays
            Dim name As String = GetControlArrayName(kvp.Key, kvp.Value(0))
            Dim netTypeName As String = kvp.Value(0).NetTypeName
            If netTypeName = Types.ToolStripSeparator.FullName Then
                netTypeName = Types.VB6Menu.FullName
            End If
            OutputCode.AppendCode(sb, "§tPublic §0 As §1(Of §2)§n", name, _controlArrayClassName, netTypeName)
        Next
    End Sub

    ''' <summary>
    ''' Declares a field for each component: Public on forms and Private otherwise, WithEvents when
    ''' the component exposes events, and Shadows when CheckRequiresShadows finds a visible base
    ''' member of the same name. For example: "Public Shadows WithEvents Name As Type".
    ''' </summary>
    Private Sub GenerateControlVariables(code As StringBuilder, compList As IEnumerable(Of VBComponent))
        Dim visibility As String = If(_projectItem.IsForm, "Public ", "Private ")
        For Each comp As VBComponent In compList
            Dim [withEvents] As String = If(comp.ExposesEvents, "WithEvents ", String.Empty)
            Dim [shadows] As String = If(CheckRequiresShadows(comp.NetName), "Shadows ", String.Empty)
            OutputCode.AppendCode(code, "§t§0§1§2§3 As §4§n", visibility, [shadows], [withEvents], comp.NetName, comp.NetTypeName)
        Next
    End Sub

    Public Function GenerateFormCode() As String
        ' Must run first: it fills _allComponents, adds support components and rewrites properties
        ' that everything below reads.
        PrepareFormGeneration()

        Dim code As New StringBuilder
        OutputCode.AppendCode(code, 1, CodeGenerator.GetStaticConstructorCode(_projectItem))

        ' Unsupported binary properties are only reported as remark text inside a region; no
        ' assignment is generated for them.
        If _projectItem.UnsupportedBinaryProperties.Count > 0 Then
            OutputCode.AppendCode(code, "#Region ""Propriedades não suportadas""§n§n")
            For Each item As String In _projectItem.UnsupportedBinaryProperties
                OutputCode.AppendCode(code, VBWarning.GetRemarkText(_projectItem.Symbol, VB6WarningID.UnsupportedBinaryProperty, 1, item))
            Next
            OutputCode.AppendCode(code, "§n#End Region§n§n")
        End If

        ' Collects one recordset-opening line per distinct DataSource/DataMember pair. Both must
        ' be nonempty and the source must be a known DataEnvironment instance. For example, source
        ' "DE" with member "Orders" gives "If DE<suffix>.rsOrders.State = 0 Then
        ' DE<suffix>.Orders()". Both lists ignore repeats.
        Dim dataBindExprList As New List(Of String)()
        For Each comp As VBComponent In _component.GetChildComponents(False)
            Dim dataSource As String = comp.GetPropertyValue(Of String)("DataSource", String.Empty)
            Dim dataMember As String = comp.GetPropertyValue(Of String)("DataMember", String.Empty)
            If (dataSource.Length > 0) AndAlso (dataMember.Length > 0) AndAlso _project.DataEnvironmentInstances.ContainsKey(dataSource) Then
                If Not _dataEnvironments.Contains(dataSource) Then
                    _dataEnvironments.Add(dataSource)
                End If
                Dim dataBindExpr As String = OutputCode.FormatCode("If §0§1.rs§2.State = 0 Then §0§1.§2()", dataSource, TranslateHelpers.DataEnvironmentSuffix, dataMember)
                If Not dataBindExprList.Contains(dataBindExpr) Then
                    dataBindExprList.Add(dataBindExpr)
                End If
            End If
        Next

        ' The constructor only calls InitializeComponents, which is declared Overrides so a base
        ' class can also call it.
        OutputCode.AppendCode(code, "§t<System.Diagnostics.DebuggerNonUserCode()> _§n§tPublic Sub New()§n§t§tMyBase.New()§n")
        OutputCode.AppendCode(code, "§t§t'Create all controls and control arrays.§n")
        OutputCode.AppendCode(code, "§t§tInitializeComponents()§n")
        OutputCode.AppendCode(code, "§tEnd Sub§n§n")
        OutputCode.AppendCode(code, "§t' This method wraps the call to InitializeComponent, but can be called from base class.§n")
        OutputCode.AppendCode(code, "§t<System.Diagnostics.DebuggerNonUserCode()> _§n§tProtected Overrides Sub InitializeComponents()§n")
        ' ObjectIsInitializing is set to True before anything else and reset to False as the last
        ' step, so everything between runs with the flag raised.
        OutputCode.AppendCode(code, "§t§tMe.ObjectIsInitializing = True§n")

        ' The recordset lines are written before InitializeComponent, so they run before any
        ' control is created.
        If dataBindExprList.Count > 0 Then
            OutputCode.AppendCode(code, "§t§t' Open recordsets exposed by DataEnvironment objects bound to controls§n")
            For Each line As String In dataBindExprList
                OutputCode.AppendCode(code, "§t§t§0§n", line)
            Next
        End If
        OutputCode.AppendCode(code, "§t§tInitializeComponent()§n")

        ' For each control array, builds the constructor argument list from the non-separator
        ' elements in list order. The type argument is the type of the last such element. With
        ' elements A, a separator, and B, the result is "New <array>(Of T)(A, B)". An array with
        ' no non-separator element is not constructed and is queued for removal.
        If _projectItem.ControlArrays.Count > 0 Then
            OutputCode.AppendCode(code, "§t§t' Initialize control arrays.§n")
            Dim controlArraysToRemove As New List(Of String)()
            For Each item As KeyValuePair(Of String, List(Of VBComponent)) In _projectItem.ControlArrays
                Dim paramList As String = String.Empty
                Dim netTypeName As String = String.Empty
                For Each comp As VBComponent In item.Value
                    If comp.NetType IsNot Types.ToolStripSeparator Then
                        If paramList.Length > 0 Then
                            paramList &= ", "
                        End If
                        paramList &= comp.NetName
                        netTypeName = comp.NetTypeName
                    End If
                Next
                If netTypeName.Length = 0 Then
                    controlArraysToRemove.Add(item.Key)
                Else
                    Dim arrayName As String = GetControlArrayName(item.Key, item.Value(0))
                    OutputCode.AppendCode(code, "§t§tMe.§0 = New §1(Of §2)(§3)§n", arrayName, _controlArrayClassName, netTypeName, paramList)
                End If
            Next
            ' Removal happens after the loop because changing a dictionary while enumerating it
            ' throws. Later steps, such as declaring the fields, then no longer see these arrays.
            For Each name As String In controlArraysToRemove
                _projectItem.ControlArrays.Remove(name)
            Next
        End If

        OutputCode.AppendCode(code, "§t§tMe.ObjectIsInitializing = False§n")
        OutputCode.AppendCode(code, "§tEnd Sub§n§n")

        ' For an MDI parent with a startup MDI child, a Load handler is generated that shows that
        ' child through its default instance.
        If (_component.NetType Is Types.VB6MdiForm) AndAlso (_project.StartupMdiChild.Length > 0) Then
            OutputCode.AppendCode(code, "§t' Automatically display the MDI child that was the startup form in the original VB6 application§n§tPrivate Sub §0_Load() Handles Me.Load§n§t§t' note that we must use the default instance, to ensure other forms can correctly reference it§n§t§t§1.Show()§n§tEnd Sub§n§n", _component.Name, _project.StartupMdiChild)
        End If

        OutputCode.AppendCode(code, "§t'Form overrides dispose to clean up the component list.§n")
        OutputCode.AppendCode(code, "§t<System.Diagnostics.DebuggerNonUserCode()> _§n§tProtected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)§n")
        OutputCode.AppendCode(code, "§t§tTry§n")
        OutputCode.AppendCode(code, "§t§t§tIf disposing Then§n")
        ' ClearDisposableFields (fields to clean up, the Terminate call) exists when the symbol is Disposable.
        If _symbol.TestModifiers(SymbolModifiers.Disposable) Then
            OutputCode.AppendCode(code, "§t§t§t§tClearDisposableFields()§n")
        End If
        OutputCode.AppendCode(code, "§t§t§t§tIf components IsNot Nothing Then components.Dispose()§n")
        OutputCode.AppendCode(code, "§t§t§tEnd If§n")
        OutputCode.AppendCode(code, "§t§tFinally§n§t§t§tMyBase.Dispose(disposing)§n§t§tEnd Try§n§tEnd Sub§n§n")

        ' GenerateWinFormCode inserts the class header at position 0 of the builder, so everything
        ' written so far ends up inside the class; it then appends InitializeComponent and the
        ' components field.
        GenerateWinFormCode(code)

        ' Field declarations come after InitializeComponent; _dataEnvironments was completed by
        ' the binding scan above.
        For Each datEnvInstName As String In _dataEnvironments
            OutputCode.AppendCode(code, "§tPublic WithEvents §0 As §0.§1§n", datEnvInstName, TranslateHelpers.DataEnvironmentDesignTimeName)
        Next

        GenerateControlArrayVariables(code)
        GenerateControlVariables(code, _allComponents)

        OutputCode.AppendCode(code, "§nEnd Class§n")
        ' The finished text goes through the shared post-processing with this item's symbol before
        ' being returned.
        Return TranslateHelpers.PostProcessCode(TranslateHelpers.GetSBString(code), _projectItem.Symbol, False, True)
    End Function

    ''' <summary>
    ''' Turns one stored VB6 property value into a VB.NET expression and emits "name.translatedName
    ''' = value". The property type is found through the VB6 name first and the translated name
    ''' second, and a null value starts as "Nothing". Name-specific cases (ToolTipText, IMEMode,
    ''' user-control enums) adjust the text first, then the type-specific branch formats it. An
    ''' empty result writes nothing, and a result ending in "[]" is never written.
    ''' </summary>
    Private Sub GeneratePropertyAssignment(code As StringBuilder, comp As VBComponent, propName As String, propValue As Object, propTranslatedName As String)
        Dim name As String = comp.GetNetName()
        Dim propType As Type = comp.GetPropertyType(propName)
        If propType Is Nothing Then
            propType = comp.GetPropertyType(propTranslatedName)
        End If
        Dim propValueStr As String = "Nothing"
        If propValue IsNot Nothing Then
            propValueStr = propValue.ToString()
        End If

        ' An empty tooltip produces nothing. For controls it becomes a SetToolTip call on
        ' ToolTip1. A plain assignment follows only when the component reports that it must
        ' serialize ToolTipText.
        If propName = "ToolTipText" Then
            If propValueStr = String.Empty Then Return
            If comp.IsControl Then
                OutputCode.AppendCode(code, "§t§tMe.ToolTip1.SetToolTip(§0, §1)§n", name, TranslateHelpers.EmbedInQuotes(propValueStr, False))
            End If
            If Not comp.MustSerializeProperty("ToolTipText") Then
                Return
            End If
        ElseIf (propName = "IMEMode") AndAlso (comp.NetType IsNot Nothing) AndAlso comp.NetType.IsSubclassOf(Types.Control) Then
            Dim imeCode As Integer = 0
            If Integer.TryParse(CStr(propValue), imeCode) Then
                propValueStr = "Windows.Forms.ImeMode." + [Enum].GetName(Types.ImeMode, imeCode)
            End If
        ElseIf (propType Is Nothing) AndAlso
                (comp.NetType Is Types.VB6UserControl) AndAlso
                (comp.Symbol.TypeSymbol IsNot Nothing) AndAlso
                (comp.Symbol.TypeSymbol.IsInProject(_project)) AndAlso
                Regex.IsMatch(propValueStr, "^\d+$") Then
            Dim projectItem = comp.Symbol.TypeSymbol.GetProjectItem
            If (projectItem IsNot Nothing) AndAlso
               (projectItem.Symbol.Symbols(propName) IsNot Nothing) AndAlso
               projectItem.Symbol.Symbols(propName).IsEnumValue Then
                Dim enumSymb As VBSymbol = projectItem.Symbol.Symbols(propName).TypeSymbol
                If enumSymb IsNot Nothing Then
                    Dim itemName As String = enumSymb.GetEnumItemName(CInt(propValueStr))
                    If itemName IsNot Nothing Then
                        propValueStr = OutputCode.FormatCode("§0.§1", enumSymb.Name, itemName)
                    End If
                End If
            End If
        End If

        If propType IsNot Nothing Then
            If propType Is Types.String Then
                propValueStr = TranslateHelpers.EmbedInQuotes(propValueStr, False)
            ElseIf propType Is Types.Char Then
                If String.IsNullOrEmpty(propValueStr) Then
                    propValueStr = "ChrW(0)"
                Else
                    propValueStr = OutputCode.FormatString("""§0""c", propValueStr.Chars(0))
                End If
            ElseIf propType Is Types.Boolean Then
                ' CBool accepts VB6 numeric truth values, so a stored -1 is written as "True" and
                ' 0 as "False".
                propValueStr = CBool(propValue).ToString()
            ElseIf propType Is Types.Keys Then
                propValueStr = TranslateHelpers.VB6ShortcutToNetKeys(propValueStr)
            ElseIf TranslateHelpers.IsColorType(propType) Then
                If Functions.EndsWithAnyOf(propValueStr, "%", "&") Then
                    propValueStr = Functions.DeleteFromEnd(propValueStr, 1)
                End If
                propValueStr = OutputCode.FormatString("FromOleColor6(CInt(§0))", propValueStr)
            ElseIf propType.IsEnum Then
                Dim enumFullName As String = propType.FullName.Replace("+"c, "."c)
                Dim valueName As String = [Enum].GetName(propType, CInt(propValue))
                If Not String.IsNullOrEmpty(valueName) Then
                    propValueStr = OutputCode.FormatCode("§0.§1", enumFullName, valueName)
                Else
                    propValueStr = OutputCode.FormatCode("CType(§0, §1)", propValue, enumFullName)
                End If
            ElseIf (propType Is Types.Short) OrElse (propType Is Types.Integer) Then
                If Functions.EndsWithAnyOf(propValueStr, "%", "&") Then
                    propValueStr = Functions.DeleteFromEnd(propValueStr, 1)
                End If
            ElseIf (propType Is Types.Single) OrElse (propType Is Types.Double) Then
                ' A decimal comma becomes a point, so "12,5" is written as 12.5.
                propValueStr = propValueStr.Replace(","c, "."c)
            ElseIf propType Is Types.Date Then
                Dim value As Date
                If ParseHelpers.IsDelimitedString(propValueStr, "#") Then
                    If Not Date.TryParse(propValueStr.Substring(1, propValueStr.Length - 2), value) Then
                        Return
                    End If
                ElseIf Regex.IsMatch(propValueStr, "^\d+$") Then
                    value = New Date(1899, 12, 30).AddDays(CInt(propValueStr))
                End If
                propValueStr = OutputCode.FormatCode("New Date(§0, §1, §2, §3, §4, §5, §6)", value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Millisecond)
            ElseIf TypeOf propValue Is FontInfo Then
                Dim fontData As FontInfo = CType(propValue, FontInfo)
                Dim styleText As String = String.Empty
                If fontData.Bold Then styleText &= " Or System.Drawing.FontStyle.Bold"
                If fontData.Italic Then styleText &= " Or System.Drawing.FontStyle.Italic"
                If fontData.Strikethrough Then styleText &= " Or System.Drawing.FontStyle.Strikeout"
                If fontData.Underline Then styleText &= " Or System.Drawing.FontStyle.Underline"
                If styleText.Length > 0 Then
                    styleText = styleText.Substring(4)
                Else
                    styleText = "System.Drawing.FontStyle.Regular"
                End If
                propValueStr = OutputCode.FormatCode("New System.Drawing.Font(""§0"", §1!, §2, System.Drawing.GraphicsUnit.Point, CType(§3, Byte))", fontData.Name, fontData.Size.ToString("0.0##", System.Globalization.CultureInfo.InvariantCulture), styleText, fontData.CharSet)
            ElseIf Types.Component.IsAssignableFrom(propType) AndAlso (TypeOf propValue Is VBComponent) Then
                propValueStr = CType(propValue, VBComponent).GetNetName()
            ElseIf Types.Component.IsAssignableFrom(propType) AndAlso (TypeOf propValue Is String) Then
                propValueStr = VBComponent.GetNetControlName(propValueStr)

            ElseIf (Types.Image.IsAssignableFrom(propType)) OrElse (propType Is Types.Icon) Then
                Dim fileBytes As Byte() = CType(propValue, Byte())
                Dim resName As String = If(Object.ReferenceEquals(comp, _projectItem.Component), "$this", comp.NetName) + "." + propName

                fileBytes = TranslateHelpers.ConvertImageBytes(fileBytes, propType)
                Dim resource As New VBResource(resName, fileBytes, propType, Nothing, Nothing)
                If (resource.Value IsNot Nothing) AndAlso (resource.Value.Length > 0) Then
                    _resources.Add(resName, resource)

                    propValueStr = OutputCode.FormatString("CType(resources.GetObject(""§0""), §1)", resName, propType.FullName)
                Else
                    propValueStr = "Nothing"
                End If

                ' Property is a PropertyBag object
            ElseIf (propType Is GetType(Dictionary(Of String, Object))) OrElse (propType Is Types.VB6PropertyBag) Then
                Dim resName As String = If(Object.ReferenceEquals(comp, _projectItem.Component), "$this", comp.NetName) + "." + propName
                If _resources.ContainsKey(resName) Then
                    propValueStr = OutputCode.FormatString("CType(resources.GetObject(""§0""), §1)", resName, "System.Collections.Generic.Dictionary(Of String,Object)")
                Else
                    propValueStr = "Nothing"
                End If

            ElseIf (propType Is Types.Object) AndAlso _project.DataEnvironmentInstances.ContainsKey(propValueStr) Then

            ElseIf PropertyIsControlReference(comp, propName, propType) Then
                Dim refComp As VBComponent = _component.GetChildComponent(propValueStr, True)
                If refComp Is Nothing Then
                    propValueStr = String.Empty
                Else
                    propValueStr = refComp.GetNetName()
                End If

            ElseIf (propType Is Types.Object) AndAlso (Functions.IsAnyOf(propName, "Tag")) Then
                propValueStr = TranslateHelpers.RenderConstantValue(propValue)
            ElseIf (Not ParseHelpers.IsDelimitedString(propValueStr, """", "#")) AndAlso
                    (propValueStr.IndexOfAny(New Char() {" "c, "\"c}) >= 0) Then
                propValueStr = TranslateHelpers.EmbedInQuotes(propValueStr, False)
            ElseIf (propType Is Types.Object) AndAlso (Not Regex.IsMatch(propValueStr, "^\p{L}[\p{L}\d_]*$", RegexOptions.IgnoreCase)) Then

                propValueStr = TranslateHelpers.RenderConstantValue(propValue)
            End If
        End If

        If propValueStr.EndsWith("[]", StringComparison.Ordinal) Then
            If VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
        ElseIf propValueStr.Length > 0 Then
            OutputCode.AppendCode(code, "§t§t§0.§1 = §2§n", name, propTranslatedName, propValueStr)
        End If
    End Sub

    ''' <summary>
    ''' Writes the initialization block of one component. A three-line comment header goes straight
    ''' to code, while all assignments are gathered in logCode, split on CRLF, stripped of empty
    ''' lines and sorted ordinally. The output therefore does not depend on property order, but
    ''' lines from custom code are sorted too. Exclusions for Name, Index, size, location, fonts,
    ''' Default and Cancel must be added before GetAssignableProperties filters the properties.
    ''' </summary>
    Private Sub GeneratePropertyInitialization(code As StringBuilder, comp As VBComponent)
        Dim logCode As New StringBuilder()

        Dim name As String = comp.GetNetName
        OutputCode.AppendCode(code, "§t§t'§n§t§t'§0§n§t§t'§n", comp.NetName)

        ' Name is assigned only when the .NET type has a Name property; the VB6 Name is preferred
        ' and NetName is the fallback.
        Dim prop As PropertyInfo = comp.NetType.GetProperty("Name")
        If prop IsNot Nothing Then
            OutputCode.AppendCode(logCode, "§t§t§0.Name = ""§1""§n", name, comp.GetPropertyValue(Of String)("Name", comp.NetName))
        End If
        comp.ExcludedProperties.Add("Name")
        comp.ExcludedProperties.Add("Index")

        ' Wrapper types that implement IVB6HasParentForm also get the form reference and their VB6
        ' name.
        If Types.IVB6HasParentForm.IsAssignableFrom(comp.NetWrapperType) Then
            OutputCode.AppendCode(logCode, "§t§t§0.ParentForm = Me§n", name)
            OutputCode.AppendCode(logCode, "§t§t§0.Name6 = ""§1""§n", name, comp.NetName)
        End If

        ' Support-object code is fetched here but appended after the generic properties; §0 in it
        ' receives the component's name.
        Dim customSerializeCode As String = GetCustomSerializedCode(comp)

        ' Integer.MinValue is the "not set" marker from GetSizeAndLocation, so a control without
        ' Width and Height gets no Size line, and one without Left and Top gets no Location line.
        Dim rect As Rectangle = GetSizeAndLocation(comp)
        If rect.Width > Integer.MinValue Then
            OutputCode.AppendCode(logCode, "§t§t§0.Size = New System.Drawing.Size(§1, §2)§n", name, rect.Width, rect.Height)
        End If
        If rect.X > Integer.MinValue Then
            OutputCode.AppendCode(logCode, "§t§t§0.Location = New System.Drawing.Point(§1, §2)§n", name, rect.X, rect.Y)
        End If

        Dim compTypeSymb As VBSymbol = EnsureComponentTypeSymbol(comp)
        ' Font parts are folded into FontInfo entries and added back to Properties, so the
        ' FontInfo branch of GeneratePropertyAssignment renders them, while the separate parts
        ' were excluded.
        Dim fontProperties As StringDictionary(Of Object) = GetFontProperties(comp, compTypeSymb, True)
        comp.Properties.AddRange(fontProperties)

        ' VB6 Default and Cancel flags on a push button become the form's AcceptButton and
        ' CancelButton and are not emitted as plain properties.
        If comp.IsPushButtonControl Then
            If comp.GetPropertyValue(Of Boolean)("Default", False) Then
                OutputCode.AppendCode(logCode, "§t§tMe.AcceptButton = §0§n", name)
            End If
            If comp.GetPropertyValue(Of Boolean)("Cancel", False) Then
                OutputCode.AppendCode(logCode, "§t§tMe.CancelButton = §0§n", name)
            End If
            comp.ExcludedProperties.Add("Default")
            comp.ExcludedProperties.Add("Cancel")
        End If

        Dim addedProperties As List(Of String) = AddPropertiesByPragmas(comp)
        AssignDefaultPropertyValues(comp)
        Dim translatedProps As StringDictionary(Of String) = Nothing
        ' translatedProps is filled through ByRef by GetAssignableProperties before the loop body
        ' runs, so the lookup below always has a map.
        For Each item As KeyValuePair(Of String, Object) In GetAssignableProperties(comp, addedProperties, translatedProps)
            Dim propName As String = item.Key
            Dim propValue As Object = item.Value
            Dim propTranslatedName As String = translatedProps.GetValue(propName, propName)
            ' A failing property is logged and skipped; the remaining properties of the component
            ' are still generated.
            Try
                GeneratePropertyAssignment(logCode, comp, propName, propValue, propTranslatedName)
            Catch ex As Exception
                _solution.LogException(ParserMessageCategory.GenerationError, My.Resources.UnableToAssingProperty, comp.Name, propName, propValue)
            End Try
        Next

        If Not String.IsNullOrEmpty(customSerializeCode) Then
            OutputCode.AppendCode(logCode, customSerializeCode, name)
        End If

        Dim sortedCode As List(Of String) = logCode.ToString().Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries).ToList()
        sortedCode.Sort(StringComparer.Ordinal)
        For Each line As String In sortedCode
            code.Append(line & vbCrLf)
        Next
    End Sub

    ''' <summary>
    ''' Returns an empty string when no resources were collected. Otherwise each resource becomes a
    ''' data element with its bytes in Base64 and a type attribute, which property-bag resources
    ''' leave out. The elements replace the placeholder data element of the embedded "Form.resx.xml"
    ''' template found in this class's namespace.
    ''' </summary>
    Public Function GenerateResourceCode() As String
        If _resources.Count = 0 Then
            Return String.Empty
        End If

        Dim xmlCode As New StringBuilder()
        For Each resource As VBResource In _resources.Values
            Dim resName As String = resource.Name
            If (resource.ResXType IsNot Nothing) AndAlso Functions.EqualStrings(resource.ResXType, Types.VB6PropertyBag.Name) Then
                OutputCode.AppendCode(xmlCode, "§t<data name=""§0"" mimetype=""§1"">§n§t§t<value>§n", resName, resource.MimeType)
            Else
                ' Appending String.Empty turns a Nothing ResXType into an empty attribute value.
                OutputCode.AppendCode(xmlCode, "§t<data name=""§0"" type=""§1"" mimetype=""§2"">§n§t§t<value>§n", resName, resource.ResXType & String.Empty, resource.MimeType)
            End If
            Dim resString As String = Convert.ToBase64String(resource.Value)
            ' Base64 text is split into lines of at most 80 characters, so 200 characters give
            ' lines of 80, 80 and 40.
            For pos As Integer = 0 To resString.Length - 1 Step 80
                Dim cnt As Integer = Math.Min(80, resString.Length - pos)
                OutputCode.AppendCode(xmlCode, "§t§t§t§0§n", resString.Substring(pos, cnt))
            Next
            OutputCode.AppendCode(xmlCode, "§t§t</value>§n§t</data>§n")
        Next

        Dim manifestName As String = Me.GetType().Namespace + ".Form.resx.xml"
        Dim baseCode As String
        Using reader As StreamReader = New StreamReader(Assembly.GetExecutingAssembly().GetManifestResourceStream(manifestName))
            baseCode = reader.ReadToEnd()
        End Using
        baseCode = baseCode.Replace("<data name=""*""/>", TranslateHelpers.GetSBString(xmlCode))
        Return baseCode
    End Function

    ''' <summary>
    ''' Writes the designer part of the class. The header is inserted at position 0, and the
    ''' Designer attribute is inserted at 0 afterwards, so it ends up above the header.
    ''' InitializeComponent then creates all components, begins their initialization, sets
    ''' properties for each child and then the form, and builds the parent hierarchy. It also runs
    ''' support epilogues, fixes the z-order, and ends initialization in the same order it began.
    ''' </summary>
    Private Sub GenerateWinFormCode(code As StringBuilder)
        code.Insert(0, OutputCode.FormatCode("<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _§nPartial Class §0§n§tInherits §1§n§n", _symbol.NetNameWithClassSuffix(Nothing), _component.NetType.FullName))

        ' A user control whose ControlContainer is "-1", the VB6 True value, gets the
        ' parent-control designer attribute.
        If (_projectItem.Kind = ProjectItemKind.UserControl) AndAlso (_component.GetPropertyValue(Of String)("ControlContainer", String.Empty) = "-1") Then
            code.Insert(0, OutputCode.FormatCode("<System.ComponentModel.Designer(""System.Windows.Forms.Design.ParentControlDesigner, System.Design"", GetType(System.ComponentModel.Design.IDesigner))> _§n"))
        End If


        OutputCode.AppendCode(code, "§n§t'Required by the Windows Form Designer§n§tPrivate components As System.ComponentModel.IContainer§n")

        OutputCode.AppendCode(code, "§n§t'NOTE: The following procedure is required by the Windows Form Designer§n")
        OutputCode.AppendCode(code, "§t'It can be modified using the Windows Form Designer.§n§t'Do not modify it using the code editor.§n")
        OutputCode.AppendCode(code, "§t<System.Diagnostics.DebuggerStepThrough()> _§n§tPrivate Sub InitializeComponent()§n")
        OutputCode.AppendCode(code, "§t§tMe.components = New System.ComponentModel.Container()§n")

        ' The resources local is declared when the count is already nonzero or the item has a
        ' resource file, since image and property-bag assignments read from it.
        If (_resources.Count > 0) OrElse (Not String.IsNullOrEmpty(_projectItem.ResourceFileName)) Then
            OutputCode.AppendCode(code, "§t§tDim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(§0))§n", _symbol.NetName)
        End If

        For Each comp As VBComponent In _allComponents
            Dim paramList As String = String.Empty
            ' Components whose type has a constructor taking IContainer are created with the
            ' components container.
            If (comp.NetType IsNot Nothing) AndAlso (comp.NetType.GetConstructor(New Type() {Types.IContainer}) IsNot Nothing) Then
                paramList = "components"
            End If
            OutputCode.AppendCode(code, "§t§t§0 = New §1(§2)§n", comp.GetNetName, comp.NetTypeName, paramList)
        Next

        For Each datEnvInstName As String In _dataEnvironments
            OutputCode.AppendCode(code, "§t§tMe.§0 = New §0.§1§n", datEnvInstName, TranslateHelpers.DataEnvironmentDesignTimeName)
        Next

        ' Begin and suspend calls run for all components before any property is set; the matching
        ' end and resume calls below use the same order.
        For Each comp As VBComponent In _allComponents
            If comp.RequiresBeginInit Then
                OutputCode.AppendCode(code, "§t§tCType(§0, System.ComponentModel.ISupportInitialize).BeginInit()§n", comp.GetNetName)
            End If
            If comp.RequiresSuspendLayout Then
                OutputCode.AppendCode(code, "§t§t§0.SuspendLayout()§n", comp.GetNetName)
            End If
        Next

        If _projectItem.RendersAsUserControl Then
            OutputCode.AppendCode(code, "§t§tCType(Me, System.ComponentModel.ISupportInitialize).BeginInit()§n")
        End If
        OutputCode.AppendCode(code, "§t§tMe.SuspendLayout()§n")

        ' Write control initializations.
        For Each comp As VBComponent In _allComponents
            GeneratePropertyInitialization(code, comp)
        Next
        GeneratePropertyInitialization(code, _component)

        ' Add items to collections (Controls, MenuItems, ...)
        code.Append(vbCrLf)
        GenerateAddChildControls(code, _component)

        ' Allow classes to add presentation epilogue code
        For Each comp As VBComponent In _allComponents
            Dim ty As Type = Nothing
            If TranslateHelpers.VB6ControlSupportTypes.TryGetValue(comp.NetWrapperType, ty) Then
                Dim vb6ObjSupport As VB6ObjectSupportBase = CreateSupportObject(ty)
                Dim objName As String = comp.GetNetName()
                Try
                    Dim infos As New ControlSupportInfo(comp, _component, objName, _fileBytes, _resources, _symbol.Pragmas, Nothing)
                    OutputCode.AppendCode(code, vb6ObjSupport.GenerateEpilogueCode(infos))
                Catch ex As Exception
                End Try
            End If
        Next

        ' The main menu, which is the last one found if there are several, toolbars, and
        ' components aligned top ("1") or bottom ("2") are collected for z-order fixes. Each group
        ' is sorted by Top, and the bottom group is reversed so the lowest control is processed
        ' first.
        Dim menuName As String = Nothing
        Dim toolbarList As New List(Of VBComponent)()
        Dim alignTopList As New List(Of VBComponent)()
        Dim alignBottomList As New List(Of VBComponent)()
        For Each child As VBComponent In _allComponents
            Dim alignment As String = child.GetPropertyValue(Of String)("Align", "0")
            If child.NetType Is Types.VB6MainMenu Then
                menuName = child.NetName
            ElseIf child.NetType Is Types.VB6Toolbar Then
                toolbarList.Add(child)
            ElseIf alignment = "1" Then
                alignTopList.Add(child)
            ElseIf alignment = "2" Then
                alignBottomList.Add(child)
            End If
        Next
        toolbarList.Sort(AddressOf CompareControlsOnTopProperty)
        alignTopList.Sort(AddressOf CompareControlsOnTopProperty)
        alignBottomList.Sort(AddressOf CompareControlsOnTopProperty)
        alignBottomList.Reverse()

        ' If a child of the form displays a background image use the SetChildIndex method
        ' to place it at the lowest index in the form.
        For Each comp As VBComponent In _projectItem.BackgroundComponents
            If comp.IsControl Then
                Dim controlName As String = comp.Symbol.NetName
                If comp.CompanionComponent IsNot Nothing Then
                    controlName = comp.CompanionComponent.Name
                End If
                OutputCode.AppendCode(code, "§t§tMe.Controls.SetChildIndex(Me.§0, 0)§n", controlName)
            End If
        Next
        If menuName IsNot Nothing Then
            OutputCode.AppendCode(code, "§t§tMe.Controls.SetChildIndex(Me.§0, 0)§n", menuName)
        End If

        For Each comp As VBComponent In toolbarList
            If (Not _projectItem.BackgroundComponents.Contains(comp)) AndAlso (Not _projectItem.ForemostComponents.Contains(comp)) Then
                ' Both the toolbar and its "_Control" companion are moved inside the toolbar's own
                ' container. Components in the background or foremost lists are skipped here
                ' because they are ordered by their own loops.
                OutputCode.AppendCode(code, "§t§t§1.Controls.SetChildIndex(Me.§0, 0)§n§t§t§1.Controls.SetChildIndex(Me.§0_Control, 0)§n", comp.NetName, comp.Container.GetNetName())
            End If
        Next

        For Each comp As VBComponent In alignTopList
            If (Not _projectItem.BackgroundComponents.Contains(comp)) AndAlso (Not _projectItem.ForemostComponents.Contains(comp)) Then
                OutputCode.AppendCode(code, "§t§t§1.Controls.SetChildIndex(Me.§0, 0)§n", comp.NetName, comp.Container.GetNetName())
            End If
        Next

        For Each comp As VBComponent In alignBottomList
            If (Not _projectItem.BackgroundComponents.Contains(comp)) AndAlso (Not _projectItem.ForemostComponents.Contains(comp)) Then
                OutputCode.AppendCode(code, "§t§t§1.Controls.SetChildIndex(Me.§0, 0)§n", comp.NetName, comp.Container.GetNetName())
            End If
        Next

        ' Foremost components are processed last, so they end at index 0, in front of every
        ' control moved earlier.
        For Each comp As VBComponent In _projectItem.ForemostComponents
            If comp.IsControl Then
                Dim controlName As String = comp.Symbol.NetName
                If comp.CompanionComponent IsNot Nothing Then
                    controlName = comp.CompanionComponent.Name
                End If
                OutputCode.AppendCode(code, "§t§tMe.Controls.SetChildIndex(Me.§0, 0)§n", controlName)
            End If
        Next

        For Each comp As VBComponent In _allComponents
            If comp.RequiresBeginInit Then
                OutputCode.AppendCode(code, "§t§tCType(§0, System.ComponentModel.ISupportInitialize).EndInit()§n", comp.GetNetName)
            End If
            If comp.RequiresSuspendLayout Then
                OutputCode.AppendCode(code, "§t§t§0.ResumeLayout(False)§n", comp.GetNetName)
            End If
        Next
        If _projectItem.RendersAsUserControl Then
            OutputCode.AppendCode(code, "§t§tCType(Me, System.ComponentModel.ISupportInitialize).EndInit()§n")
        End If
        ' The form's own layout is resumed last, and PerformLayout applies all the docking and
        ' ordering set above.
        OutputCode.AppendCode(code, "§t§tMe.ResumeLayout(False)§n§t§tMe.PerformLayout()§n§tEnd Sub§n§n")

    End Sub

    Private Function GetAssignableProperties(comp As VBComponent, addedProperties As List(Of String), ByRef translatedProps As StringDictionary(Of String)) As StringDictionary(Of Object)
        Dim result As New StringDictionary(Of Object)()
        Dim ignoreMembersRegex As Regex = GetIgnoreMembersRegex(comp, translatedProps)
        For Each kvp As KeyValuePair(Of String, Object) In comp.Properties
            Dim propName As String = kvp.Key
            If addedProperties.Contains(propName) OrElse (
                (Not comp.ExcludedProperties.Contains(propName)) AndAlso
                (Not propName.StartsWithChar("_"c)) AndAlso
                ((ignoreMembersRegex Is Nothing) OrElse (Not ignoreMembersRegex.IsMatch(propName)))) Then
                If Not result.ContainsKey(kvp.Key) Then
                    result.Add(kvp.Key, kvp.Value)
                Else
                    DebugHelpers.Trace(1, "FormGenerator.GetAssignableProperties: key already exists for {0}.{1}", comp.Name, kvp.Key)
                End If
            End If
        Next
        Return result
    End Function

    Private Function GetControlArrayName(name As String, comp As VBComponent) As String
        ' Control arrays in VB.Net do not accept name letter cases different than the control declaration
        ' Therefore we must compute the name based on the declaration symbol name, and not the supplied (by the VB6 code) string
        Dim declarationSymbol As VBSymbol = _projectItem.FindSymbol(name, Nothing, False, Nothing, "")
        Dim arrayName As String = declarationSymbol.NetName

        ' Placeholder arrays get a separate name, so a declaration symbol "Text1" yields
        ' "Text1_Placeholders" for placeholder elements.
        If comp.NetType Is Types.VB6Placeholder Then
            arrayName &= "_Placeholders"
        End If
        Return arrayName
    End Function

    ''' <summary>
    ''' Asks the support object registered for the wrapper type for custom property code. A missing
    ''' support type or any exception yields an empty string, which the caller skips.
    ''' PrepareFormGeneration looks support types up by NetType, while this method uses
    ''' NetWrapperType.
    ''' </summary>
    Private Function GetCustomSerializedCode(comp As VBComponent) As String
        Dim ty As Type = Nothing
        If TranslateHelpers.VB6ControlSupportTypes.TryGetValue(comp.NetWrapperType, ty) Then
            Dim vb6ObjSupport As VB6ObjectSupportBase = CreateSupportObject(ty)
            Dim objName As String = comp.GetNetName()
            Try
                Dim infos As New ControlSupportInfo(comp, _component, objName, _fileBytes, _resources, _symbol.Pragmas, Nothing)
                Return vb6ObjSupport.GeneratePropertyCode(infos)
            Catch ex As Exception
            End Try
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Flattened VB6 font: the separate Name, Size, Charset, Weight and style parts collected into
    ''' one value that GeneratePropertyAssignment renders as a Font constructor.
    ''' </summary>
    Private Structure FontInfo
        Public Name As String
        Public Size As Single
        Public CharSet As Integer
        Public Bold As Boolean
        Public Italic As Boolean
        Public Underline As Boolean
        Public Strikethrough As Boolean
    End Structure

    ''' <summary>
    ''' Finds each font stored as parts, such as "Font.Name" and "Font.Size", and returns a FontInfo
    ''' keyed by "Font". A part group counts as a font when the type symbol marks it as a GDI font,
    ''' or when all six sibling parts exist. If no "Font" is found on a contained non-ActiveX
    ''' component with a Font property, the parent's font entries are returned. Failing that, a
    ''' default font is written straight into the component's properties rather than into the
    ''' result.
    ''' </summary>
    Private Function GetFontProperties(comp As VBComponent, typeSymb As VBSymbol, Optional setExcludedProperties As Boolean = True) As StringDictionary(Of Object)
        Dim result As New StringDictionary(Of Object)()

        For Each kvp As KeyValuePair(Of String, Object) In comp.Properties
            Dim propName As String = kvp.Key
            If propName.EndsWith(".Name", StringComparison.Ordinal) AndAlso (Not comp.ExcludedProperties.Contains(propName)) Then
                propName = Functions.DeleteFromEnd(propName, 5)
                Dim propSymb As VBSymbol = Nothing
                If typeSymb IsNot Nothing Then
                    propSymb = typeSymb.Symbols(propName)
                End If
                If (((propSymb IsNot Nothing) AndAlso
                     (propSymb.EvalTypeSymbol(_projectItem) IsNot Nothing) AndAlso
                     (propSymb.IsGdiFont)) OrElse
                    ((comp.Properties.ContainsKey(propName + ".Size")) AndAlso
                     (comp.Properties.ContainsKey(propName + ".Charset")) AndAlso
                     (comp.Properties.ContainsKey(propName + ".Weight")) AndAlso
                     (comp.Properties.ContainsKey(propName + ".Italic")) AndAlso
                     (comp.Properties.ContainsKey(propName + ".Strikethrough")) AndAlso
                     (comp.Properties.ContainsKey(propName + ".Underline")))) Then
                    Dim fontData As FontInfo
                    fontData.Name = comp.GetPropertyValue(Of String)(propName + ".Name", "Arial")
                    fontData.Size = comp.GetPropertyValue(Of Single)(propName + ".Size", 8.0F)
                    fontData.CharSet = comp.GetPropertyValue(Of Integer)(propName + ".Charset", 0)
                    ' Weights above 400 count as bold, so 700 gives Bold and 400 does not.
                    fontData.Bold = comp.GetPropertyValue(Of Integer)(propName + ".Weight", 400) > 400
                    fontData.Italic = comp.GetPropertyValue(Of Boolean)(propName + ".Italic", False)
                    fontData.Strikethrough = comp.GetPropertyValue(Of Boolean)(propName + ".Strikethrough", False)
                    fontData.Underline = comp.GetPropertyValue(Of Boolean)(propName + ".Underline", False)

                    Dim replaceFontPragma As VBPragma = _symbol.Pragmas.Search("replacefontsize", fontData.Name, fontData.Size)
                    If replaceFontPragma IsNot Nothing Then
                        fontData.Name = replaceFontPragma.Arguments(2)
                        fontData.Size = CSng(replaceFontPragma.Arguments(3))
                    Else
                        replaceFontPragma = _symbol.Pragmas.Search("replacefont", fontData.Name)
                        If replaceFontPragma IsNot Nothing Then
                            fontData.Name = replaceFontPragma.Arguments(1)
                        End If
                    End If

                    If Functions.IsAnyOf(fontData.Name, "Courier", "Fixedsys") Then
                        fontData.Name = "Courier New"
                    ElseIf Functions.IsAnyOf(fontData.Name, "Modern", "MS Sans Serif", "MS Serif", "Roman", "Script", "Small Fonts", "System", "Terminal") OrElse
                            fontData.Name.StartsWith("WST_", StringComparison.Ordinal) Then
                        fontData.Name = "Microsoft Sans Serif"
                    End If

                    result.Add(propName, fontData)
                    ' Only the component's own call excludes the parts; the recursive call for the
                    ' parent passes False so the parent's properties stay assignable.
                    If setExcludedProperties Then
                        comp.ExcludedProperties.AddRange(New String() {propName + ".Name", propName + ".Size", propName + ".Charset",
                                                                       propName + ".Weight", propName + ".Italic", propName + ".Strikethrough",
                                                                       propName + ".Underline"})
                    End If
                End If
            End If
        Next

        ' VB6 forms inherit the design font from their parent...
        ' We apply the font here so it will be properly inherited in .Net at run-time.
        If (comp.Container IsNot Nothing) AndAlso (Not result.ContainsKey("Font")) AndAlso
            (comp.NetType IsNot Nothing) AndAlso (Not comp.NetType.IsSubclassOf(Types.AxHost)) AndAlso (comp.NetType.GetProperty("Font") IsNot Nothing) Then
            Dim parentForm As VBComponent = comp.Parent
            If (parentForm IsNot Nothing) AndAlso Not (parentForm Is comp) Then
                ' All font entries of the parent are returned in place of this component's result.
                Dim parentFontProps As StringDictionary(Of Object) = GetFontProperties(parentForm, parentForm.Symbol, False)
                If parentFontProps.Count > 0 Then
                    Return parentFontProps
                End If
            End If

            ' We were not able to get the font from parent form properties, try to apply project defaults
            Dim defaultFont As New FontInfo()
            defaultFont.Name = "Microsoft Sans Serif"
            defaultFont.Size = 8.0F
            Dim defaultFontPragma As VBPragma = _symbol.Pragmas.Search("formfont")
            If defaultFontPragma IsNot Nothing Then
                defaultFont.Name = defaultFontPragma.Arguments(0)
                If defaultFontPragma.Arguments.Length >= 2 Then
                    defaultFont.Size = CInt(defaultFontPragma.Arguments(1))
                End If
            End If
            comp.Properties.Add("Font", defaultFont)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Always replaces translatedProps with a new map. IgnoreMembers is used as an alternation
    ''' anchored at both ends and matched ignoring case, so "Border.*|Appearance" matches
    ''' "BorderStyle" but not "MyBorder". An invalid pattern is logged and gives Nothing.
    ''' TranslateProperties is read as "Old=New" pairs separated by commas, and entries without
    ''' exactly one "=" are ignored.
    ''' </summary>
    Private Function GetIgnoreMembersRegex(comp As VBComponent, Optional ByRef translatedProps As StringDictionary(Of String) = Nothing) As Regex
        Dim objectAttribute As VB6ObjectAttribute = ParseHelpers.GetVB6ObjectAttribute(comp.NetType, comp.NetWrapperType)
        translatedProps = New StringDictionary(Of String)()
        Dim result As Regex = Nothing

        If objectAttribute IsNot Nothing Then
            Dim ignoreMembers As String = objectAttribute.IgnoreMembers
            Dim translateProperties As String = objectAttribute.TranslateProperties

            ' If an UserControl has ignoremembers or translateproperties pragmas,
            ' they will be added to those of the framework control.
            If ExternalObjectsHelpers.DefaultUserControlType.IsAssignableFrom(comp.NetType) Then
                Dim compTypeSymb As VBSymbol = comp.Symbol.EvalTypeSymbol(_projectItem)
                If compTypeSymb IsNot Nothing Then
                    Dim ignoreMembersPragmaText As String = comp.Symbol.TypeSymbol.GetTextPragma("ignoremembers", String.Empty)
                    If ignoreMembersPragmaText.Length > 0 Then
                        ignoreMembers = ignoreMembersPragmaText + If(ignoreMembers.Length > 0, "|", String.Empty) + ignoreMembers
                    End If
                    Dim translatePropertiesPragmaText As String = comp.Symbol.TypeSymbol.GetTextPragma("translateproperties", String.Empty)
                    If translatePropertiesPragmaText.Length > 0 Then
                        translateProperties = translatePropertiesPragmaText + If(translateProperties.Length > 0, ",", String.Empty) + translateProperties
                    End If
                End If
            End If

            If ignoreMembers.Length > 0 Then
                Try
                    result = New Regex("^(" + ignoreMembers + ")$", RegexOptions.IgnoreCase)
                Catch ex As Exception
                    _solution.LogWarning(ParserMessageCategory.PragmaError, "ERRO {0} ao evaluar a expressão regular: {1}", ex.Message, ignoreMembers)
                End Try
            End If
            For Each propEq As String In translateProperties.Split(New Char() {","c})
                Dim tokens As String() = propEq.Split(New Char() {"="c})
                If tokens.Length = 2 Then
                    translatedProps.Add(tokens(0), tokens(1))
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Converts VB6 twips to pixels for controls, and for GalneRex shapes, once Left is present and
    ''' not excluded. At 15 twips per pixel, a Width of 1450 gives CInt(96.67) = 97. The location is
    ''' shifted by the container's DeltaLeft and DeltaTop, and all four properties are then
    ''' excluded. Parts that are missing keep Integer.MinValue.
    ''' </summary>
    Private Function GetSizeAndLocation(comp As VBComponent) As Rectangle
        Dim rect As New Rectangle(Integer.MinValue, Integer.MinValue, Integer.MinValue, Integer.MinValue)
        Dim isGalneRex As Boolean = Functions.IsDefinedInGalneRex(comp.NetType.FullName)
        If comp.IsControl OrElse (isGalneRex AndAlso (comp.TypeName = "VB.Shape")) Then
            If comp.Properties.ContainsKey("Left") AndAlso (Not comp.ExcludedProperties.Contains("Left")) Then
                Dim twipsX As Double = TranslateHelpers.GetTwipsPerPixelsX()
                Dim twipsY As Double = TranslateHelpers.GetTwipsPerPixelsY()
                If comp.Properties.ContainsKey("Width") AndAlso comp.Properties.ContainsKey("Height") Then
                    rect.Width = CInt(comp.GetPropertyValue(Of Single)("Width", 0.0F) / twipsX)
                    rect.Height = CInt(comp.GetPropertyValue(Of Single)("Height", 0.0F) / twipsY)
                End If
                If comp.Properties.ContainsKey("Left") AndAlso comp.Properties.ContainsKey("Top") Then
                    rect.X = CInt(comp.GetPropertyValue(Of Single)("Left", 0.0F) / twipsX)
                    rect.Y = CInt(comp.GetPropertyValue(Of Single)("Top", 0.0F) / twipsY)
                    If comp.Container IsNot Nothing Then
                        rect.X += comp.Container.DeltaLeft
                        rect.Y += comp.Container.DeltaTop
                    End If
                End If
                comp.ExcludedProperties.AddRange(New String() {"Left", "Top", "Width", "Height"})
                Return rect
            End If
        End If

        ' GalneRex lines have no rectangle; their stored endpoints are shifted by the container
        ' offsets in place and the returned rectangle stays unset.
        If isGalneRex AndAlso (comp.TypeName = "VB.Line") Then
            If comp.Container IsNot Nothing Then
                comp.SetProperty("X1_", comp.GetPropertyValue(Of Integer)("X1_", 0) + comp.Container.DeltaLeft)
                comp.SetProperty("X2_", comp.GetPropertyValue(Of Integer)("X2_", 0) + comp.Container.DeltaLeft)
                comp.SetProperty("Y1_", comp.GetPropertyValue(Of Integer)("Y1_", 0) + comp.Container.DeltaTop)
                comp.SetProperty("Y2_", comp.GetPropertyValue(Of Integer)("Y2_", 0) + comp.Container.DeltaTop)
            End If
        End If

        Return rect
    End Function

    Private Sub PrepareFormGeneration()
        _component.ExcludedProperties.Add("LockControls")

        ' Must read (removing companion components) and store the list of components here.
        ' because any changes in childs or properties before the GetChildComponent will be reflected there.
        Dim allComps As List(Of VBComponent) = _component.GetChildComponents(True)

        Dim additionalContainers As New List(Of VBComponent)()
        For Each comp As VBComponent In allComps
            If comp.NetType Is Nothing AndAlso VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()

            If comp.NetType Is Types.VB6UserControl Then
                ' A user control's type name has its project prefix replaced by that project's
                ' .NET name when the project is found, so "Proj.Ctl" becomes "<Proj net
                ' name>.Ctl".
                Dim splits As String() = comp.TypeName.Split("."c)
                Dim proj As VBProject = _solution.GetProjectByName(splits(0))
                If proj IsNot Nothing Then
                    splits(0) = proj.NetName
                End If
                comp.NetTypeName = String.Join(".", splits)
                comp.RemoveProperty("Bindings")
            End If

            ' Packs the DataFormat parts into one "DataFormatValues" string joined by "°@°". The
            ' order is type, format, true, false and null values, first day of week, first week of
            ' year. Defaults are "True", "False", empty, "0" and "0". Every DataFormat part is
            ' then excluded from plain assignment.
            Dim dataFormatType As String = comp.GetPropertyValue(Of String)("DataFormat.Type", String.Empty)
            If dataFormatType.Length > 0 Then
                ' Use a custom delimiter, since any character can occur within the string
                Dim values As String() = New String() {
                    dataFormatType, comp.GetPropertyValue(Of String)("DataFormat.Format", String.Empty),
                    comp.GetPropertyValue(Of String)("DataFormat.TrueValue", "True"), comp.GetPropertyValue(Of String)("DataFormat.FalseValue", "False"),
                    comp.GetPropertyValue(Of String)("DataFormat.NullValue", String.Empty), comp.GetPropertyValue(Of String)("DataFormat.FirstDayOfWeek", "0"),
                    comp.GetPropertyValue(Of String)("DataFormat.FirstWeekOfYear", "0")}
                comp.Properties.Add("DataFormatValues", String.Join("°@°", values))

                comp.ExcludedProperties.AddRange(New String() {"DataFormat.Type", "DataFormat.Format", "DataFormat.TrueValue", "DataFormat.FalseValue", "DataFormat.NullValue",
                                                               "DataFormat.FirstDayOfWeek", "DataFormat.FirstWeekOfYear", "DataFormat.LCID", "DataFormat.SubFormatType",
                                                               "DataFormat.HaveTrueFalseNull"})
            End If

            Dim ty As Type = Nothing
            If TranslateHelpers.VB6ControlSupportTypes.TryGetValue(comp.NetType, ty) Then
                Dim vb6ObjSupport As VB6ObjectSupportBase = CreateSupportObject(ty)
                Try
                    Dim infos As New ControlSupportInfo(comp, _component, Nothing, _fileBytes, _resources, _symbol.Pragmas, allComps)
                    ' Components created by a support object are only collected here, because the
                    ' snapshot is still being enumerated; a support object that throws contributes
                    ' nothing.
                    Dim products As VBComponent() = vb6ObjSupport.ParseProperties(infos)
                    If products IsNot Nothing Then
                        additionalContainers.AddRange(products)
                    End If
                Catch ex As Exception
                End Try
            End If
        Next

        ' Dispersal can be done only after supporting components have been created in the loop above.
        If additionalContainers.Count > 0 Then
            ' Companions are first moved into their owner's container, then each produced
            ' component is added to the Components of its own container.
            For Each comp As VBComponent In _component.GetChildComponents(False)
                If comp.CompanionComponent IsNot Nothing Then
                    comp.CompanionComponent.Container = comp.Container
                End If
            Next
            For Each comp As VBComponent In additionalContainers
                comp.Container.Components.Add(comp)
            Next
        End If

        ' The list is read again so the components just added are included. A value starting with
        ' a backspace or tab, or a property with a binary format, is queued. Obsolete, ignored and
        ' excluded properties are skipped under either the original or the translated name.
        Dim allChildComponents As List(Of VBComponent) = _component.GetChildComponents(True)
        For Each comp As VBComponent In allChildComponents
            If comp.NetType IsNot Types.VB6Placeholder Then
                Dim binaryPropertiesToReplace As New StringDictionary(Of String)()
                Dim translatedProps As StringDictionary(Of String) = Nothing
                Dim ignoreMembers As Regex = GetIgnoreMembersRegex(comp, translatedProps)
                For Each kvp As KeyValuePair(Of String, Object) In comp.Properties
                    If kvp.Value IsNot Nothing Then
                        Dim propName As String = kvp.Key
                        Dim propValueStr As String = kvp.Value.ToString()
                        If translatedProps.ContainsKey(propName) Then
                            propName = translatedProps(propName)
                        End If
                        If propValueStr.StartsWithChar(vbBack) OrElse propValueStr.StartsWithChar(vbTab) OrElse (comp.GetPropertyFormat(propName) <> VB6BinaryFormat.None) Then
                            Dim pinfo As System.Reflection.PropertyInfo = comp.GetPropertyInfo(propName)
                            If (pinfo Is Nothing) OrElse Not Attribute.IsDefined(pinfo, Types.ObsoleteAttribute) Then
                                If (ignoreMembers Is Nothing) OrElse ((Not ignoreMembers.IsMatch(propName)) AndAlso Not ignoreMembers.IsMatch(kvp.Key)) Then
                                    If Not comp.ExcludedProperties.Contains(propName) AndAlso
                                       Not comp.ExcludedProperties.Contains(kvp.Key) Then
                                        binaryPropertiesToReplace.Add(kvp.Key, propName)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' Replacement runs after the scan because it changes comp.Properties; the key is
                ' the stored name and the value is the translated name. A failed replacement
                ' leaves the property as it was.
                For Each kvp As KeyValuePair(Of String, String) In binaryPropertiesToReplace
                    If Not ResourceUtils.ReplaceBinaryProperty(comp, kvp.Key, _fileBytes, VB6BinaryFormat.None, kvp.Value) Then
                        If VB6SpecialMethods.ConditionalBreak(1) Then Debugger.Break()
                    End If
                Next
            End If
        Next
        _allComponents = _component.GetChildComponents(False)

        ' Move image lists to the top of the component list
        For index As Integer = 0 To _allComponents.Count - 1
            Dim child As VBComponent = _allComponents(index)
            If child.NetType Is Types.VB6ImageList Then
                _allComponents.RemoveAt(index)
                _allComponents.Insert(0, child)
            End If
        Next

        ' Exclude obsolete properties
        If Not _keepObsoleteProperties Then
            ExcludeObsoleteProperties(_component, _component.NetType)

            For Each comp As VBComponent In _allComponents
                ExcludeObsoleteProperties(comp, comp.NetType)
                If comp.NetWrapperType IsNot Nothing Then
                    ExcludeObsoleteProperties(comp, comp.NetWrapperType)
                End If
            Next
        End If

        ' Change component properties as defined by ChangeProperty pragmas (at project and form level)
        Dim pragmaList As List(Of VBPragma) = _project.Symbol.GetChangePropertyPragmas()
        pragmaList.AddRange(_symbol.GetChangePropertyPragmas())
        For Each pragma As VBPragma In pragmaList
            Dim propName As String = pragma.Arguments(0)
            Dim propValue As String = pragma.Arguments(1)
            ' Argument 0 is the property, 1 the value, and 2 and 3 are type and name patterns
            ' anchored at both ends and matched ignoring case.
            Dim typeRegex As New Regex("^" + pragma.Arguments(2) + "$", RegexOptions.IgnoreCase)
            Dim nameRegex As New Regex("^" + pragma.Arguments(3) + "$", RegexOptions.IgnoreCase)
            Dim arithmeticOperator As String = String.Empty
            ' A leading operator in the value selects arithmetic: "+120" adds 120 and "*2"
            ' doubles. "/" and "\" both divide as floating point, and "=" or no operator sets the
            ' value directly.
            If "+-*/\=".Contains(propValue.Substring(0, 1)) Then
                arithmeticOperator = propValue.Substring(0, 1)
                propValue = propValue.Substring(1)
            End If

            For Each comp As VBComponent In _allComponents
                If (comp.TypeName IsNot Nothing) AndAlso typeRegex.IsMatch(comp.TypeName) AndAlso nameRegex.IsMatch(comp.NameAndIndex) Then
                    Dim currentValue As Object = Nothing
                    ' A property the component lacks is added with the value text, operator
                    ' already removed, whatever the operator was.
                    If Not comp.Properties.TryGetValue(propName, currentValue) Then
                        comp.Properties.Add(propName, propValue)
                    Else
                        If Functions.IsAnyOf(arithmeticOperator, String.Empty, "=") Then
                            Try
                                comp.SetProperty(propName, Convert.ChangeType(propValue, comp.GetPropertyType(propName)))
                            Catch ex As Exception
                                ' Changed property missing in the original VB6 control. Ignore the situation.
                            End Try
                        Else
                            Try
                                Dim valueAsDouble As Double = comp.GetPropertyValue(Of Double)(propName, 0.0#)
                                Select Case arithmeticOperator
                                    Case "+"
                                        valueAsDouble += CDbl(propValue)
                                    Case "-"
                                        valueAsDouble -= CDbl(propValue)
                                    Case "*"
                                        valueAsDouble *= CDbl(propValue)
                                    Case "/", "\"
                                        valueAsDouble /= CDbl(propValue)
                                End Select
                                comp.SetProperty(propName, Convert.ChangeType(valueAsDouble, comp.GetPropertyType(propName)))
                            Catch ex As Exception
                                ' Error modifying property. This is fine.
                            End Try
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' True for Object properties whose TypeConverter names the DataSourceConverter type followed
    ''' by a comma, as in an assembly-qualified name, or whose VB6 annotation sets ControlRef. True
    ''' as well for IVB6DataSource and any Component type. Everything else gives False.
    ''' </summary>
    Private Function PropertyIsControlReference(comp As VBComponent, propName As String, ty As Type) As Boolean
        If ty Is Types.Object Then
            Dim pinfo As PropertyInfo = comp.GetPropertyInfo(propName)
            If pinfo IsNot Nothing Then
                Dim attrib As TypeConverterAttribute = Functions.GetCustomAttribute(Of TypeConverterAttribute)(pinfo)
                Dim attrib6 As VB6AnnotationAttribute = Functions.GetCustomAttribute(Of VB6AnnotationAttribute)(pinfo)
                If (attrib IsNot Nothing) AndAlso attrib.ConverterTypeName.StartsWith(Types.DataSourceConverter.FullName + ",", StringComparison.Ordinal) Then
                    Return True
                End If

                If (attrib6 IsNot Nothing) AndAlso attrib6.ControlRef Then
                    Return True
                End If
            End If

        ElseIf (ty Is Types.IVB6DataSource) OrElse (Types.Component.IsAssignableFrom(ty)) Then
            Return True
        End If
        Return False
    End Function

End Class
