' Generates the opening and closing text of a converted class or module, writing through EmitCode,
' AppendCode and FormatCode, where §0, §1… are filled from the trailing arguments in order.
' GenerateClassHeader emits the type-level attributes (ProgId, COM GUIDs, VB6 annotations,
' transaction and serialization markers), the Class or Module line, and the Inherits and
' Implements clauses. It then raises _codeIndentLevel and declares fields for unsupported
' controls. GenerateClassFooter emits constructor, dispose, serialization and data-binding
' members, then lowers the indent and closes the type. The header must run first: it records
' _classCodeIndex and starts the companion Interface text in _interfaceCode, which the footer uses
' and closes.
Imports System.Text
Imports System.Text.RegularExpressions
Imports VBLibrary
Imports VBLibrary.Extensions

Partial Public Class CodeGenerator

#Region "Private Variables"

#End Region

    ''' <summary>
    ''' Emits the members that depend on the item as a whole, then closes the type. Each block is
    ''' guarded by its own test, so a given item may get none, some or all of these sections, in
    ''' this fixed order.
    ''' </summary>
    Private Sub GenerateClassFooter()
        ' An explicit constructor is considered only for classes that are not rendered as a
        ' Module, since a Module cannot have an instance constructor.
        If _projectItem.Kind = ProjectItemKind.Class AndAlso _projectItem.RenderMode <> ClassRenderMode.Module Then
            Dim constructor As String = String.Empty
            ' The Class_Initialize call is added before the InitProperties call, so the emitted
            ' constructor runs them in that order.
            If _hasClassInitialize Then constructor &= FormatCode("§tClass_Initialize_VB6()§n")

            ' Here Kind is always Class, so the name looked up is "Class_InitProperties".
            Dim initPropertiesSymbolName As String = _projectItem.Kind.ToString() & "_InitProperties"
            If _projectItem.IsMethodDefined(initPropertiesSymbolName) Then
                constructor &= FormatCode("§t§0()§n", initPropertiesSymbolName)
            End If

            ' When neither call was collected, no Sub New is written at all and the compiler's
            ' default constructor applies.
            If Not String.IsNullOrEmpty(constructor) Then
                EmitCode("#Region ""Constructor""§n§n")

                ' Only the "PublicNotCreatable" instancing value gets a Protected Friend
                ' constructor; every other value, including an empty one, gets a Public one.
                If _projectItem.GetInstancingProperty() = "PublicNotCreatable" Then
                    EmitCode("' Construtor padrao que impede a instanciacao fora do assembly§nProtected Friend Sub New()§n")
                Else
                    EmitCode("' Construtor padrao publico§nPublic Sub New()§n")
                End If
                EmitCode(constructor)
                EmitCode("§t' Adicione codigo de inicializacao aqui§n")
                EmitCode("End Sub§n§n#End Region§n§n")
            End If
        End If

        ' A static constructor is added only when the project is rendered as a DLL, and then only
        ' for classes and DataEnvironments.
        If _project.RenderAsDll Then
            If _projectItem.Kind = ProjectItemKind.Class OrElse _projectItem.Kind = ProjectItemKind.DataEnvironment Then
                EmitCode(GetStaticConstructorCode(_projectItem))
            End If
        End If

        ' The branches below are tested in order and the first match wins. An item marked
        ' Disposable that is not a DataEnvironment, MTS class, class, form or user control gets no
        ' dispose code.
        If _projectItem.Symbol.TestModifiers(SymbolModifiers.Disposable) Then
            ' The cleanup text holds the terminate call and the Set-Nothing lines, and is reused
            ' by whichever Dispose shape is chosen.
            Dim disposeCode As String = GenerateCleanupCode()
            ' These items inherit a base class (see the Inherits lines in the header), so
            ' Dispose(disposing) is overridden. The Finally makes MyBase.Dispose run even if the
            ' cleanup throws.
            If _projectItem.Kind = ProjectItemKind.DataEnvironment OrElse _projectItem.IsMtsClass Then
                EmitCode("Protected Overrides Sub Dispose(disposing As Boolean)§n" _
                       & "§tTry§n" _
                       & "§0§tFinally§n" _
                       & "§t§tMyBase.Dispose(disposing)§n" _
                       & "§tEnd Try§n" _
                       & "End Sub§n§n", _
                       disposeCode)
            ElseIf _projectItem.Kind = ProjectItemKind.Class AndAlso _projectItem.SubTerminateName Is Nothing Then
                ' A plain class without a terminate routine gets only IDisposable.Dispose and no
                ' finalizer, so its cleanup runs only when Dispose is called explicitly.
                EmitCode("Public Overridable Sub Dispose() Implements System.IDisposable.Dispose§n" _
                       & "§0End Sub§n§n", _
                       disposeCode)
            ElseIf _projectItem.Kind = ProjectItemKind.Class Then
                ' With a terminate routine the full dispose pattern is emitted. The finalizer
                ' calls Dispose(False), and its exceptions are swallowed only when the VB6Config
                ' IgnoreExceptionsInFinalizers flag is true at run time.
                EmitCode("Protected Overrides Sub Finalize()§n" _
                       & "§tTry§n" _
                       & "§t§tDispose(False)§n" _
                       & "§tCatch ex As Exception When §0.IgnoreExceptionsInFinalizers§n" _
                       & "§t§t' ignora erros que possam ser causados por finalizacoes de objetos ja finalizados§n" _
                       & "§tEnd Try§n" _
                       & "End Sub§n§n", _
                       Types.VB6Config.Name, _projectItem.SubTerminateName)

                ' GC.SuppressFinalize stops the finalizer from running the same cleanup a second
                ' time after an explicit Dispose.
                EmitCode("Public Sub Dispose() Implements System.IDisposable.Dispose§n" _
                       & "§tDispose(True)§n" _
                       & "§tGC.SuppressFinalize(Me)§n" _
                       & "End Sub§n§n")

                ' The cleanup body ignores the disposing argument, so the terminate call and field
                ' clearing run on both the finalizer and the Dispose path.
                EmitCode("Protected Overridable Sub Dispose(disposing As Boolean)§n" _
                       & "§0End Sub§n§n", _
                       disposeCode)
            ElseIf _projectItem.IsForm OrElse _projectItem.RendersAsUserControl() Then
                ' Forms and user controls get only a private helper here, not a Dispose member.
                EmitCode("' Libera todos os campos IDisposable da classe§n" _
                       & "Private Sub ClearDisposableFields()§n" _
                       & "§0End Sub§n§n", _
                       disposeCode)
            End If
        End If

        ' The two members below must agree: GetObjectData stores the property bag under "Contents"
        ' and the deserialization constructor reads the same key back.
        If _projectItem.IsSerializable Then
            EmitCode("#Region ""Membros ISerializable""§n§n")

            ' The System.Runtime.Serialization prefix is simplified once and reused for all three
            ' type references in this signature.
            EmitCode("Private Sub GetObjectData(info As §0SerializationInfo, context As §0StreamingContext) Implements §0ISerializable.GetObjectData§n", SimplifyNamespace("System.Runtime.Serialization"))
            EmitCode("§tDim propBag As New §0§n", Types.VB6PropertyBag.Name)
            ' When there is no WriteProperties routine, a warning remark takes the place of the
            ' body, so nothing is serialized.
            If _projectItem.IsMethodDefined(_projectItem.Kind.ToString() & "_WriteProperties") Then
                EmitCode("§t§0_WriteProperties(propBag)§n", _projectItem.Kind.ToString())
                EmitCode("§tinfo.AddValue(""Contents"", propBag.Contents)§n")
            Else
                ' The null symbol and the 1 passed here match the deserialization constructor's
                ' warning below.
                EmitCode(VBWarning.GetRemarkText(Nothing, VB6WarningID.CreateSerializationMember, 1))
            End If
            EmitCode("End Sub§n§n")

            ' The constructor is Private, so it is reachable only through the serialization
            ' machinery.
            EmitCode("Private Sub New(info As §0SerializationInfo, context As §0StreamingContext)§n", SimplifyNamespace("System.Runtime.Serialization"))
            EmitCode("§tDim propBag As New §0§n", Types.VB6PropertyBag.Name)

            ' InitProperties runs before ReadProperties, so defaults are set first and then
            ' overwritten by whatever the stored bag contains.
            Dim initPropertiesSymbolName As String = _projectItem.Kind.ToString() & "_InitProperties"
            If _projectItem.IsMethodDefined(initPropertiesSymbolName) Then
                EmitCode("§t§0()§n", initPropertiesSymbolName)
            End If

            If _projectItem.IsMethodDefined(_projectItem.Kind.ToString() & "_ReadProperties") Then
                ' The stored value is fetched as Object and assigned straight to Contents before
                ' the ReadProperties routine sees the bag.
                EmitCode("§tpropBag.Contents = info.GetValue(""Contents"", GetType(Object))§n")
                EmitCode("§t§0_ReadProperties(propBag)§n", _projectItem.Kind.ToString())
            Else
                ' Without a ReadProperties routine, a warning remark is emitted and the bag is
                ' created but never filled.
                EmitCode(VBWarning.GetRemarkText(Nothing, VB6WarningID.CreateSerializationConstructor, 1))
            End If
            EmitCode("End Sub§n§n")

            EmitCode("#End Region§n§n")
        End If

        ' Variant conversion operators are requested for every item kind; whatever text comes back
        ' is emitted as is.
        EmitCode(GenerateVariantConversionOperators(_projectItem.Symbol))

        ' Emits the data-source interface members. Both of them forward to the same
        ' Class_GetDataMember routine when it exists.
        If _projectItem.Component.IsDataSourceClass() Then
            EmitCode("#Region ""Membros §0""§n§n", Types.IVB6DataSourceClass.Name)

            EmitCode("Protected Sub DataSource_GetDataMember(ByRef dataMember As String, ByRef data As Object) Implements §0.GetDataMember§n", _
                     Types.IVB6DataSourceClass.Name)

            ' Kind.ToString() gives the VB6 event prefix, so for a class this is
            ' "Class_GetDataMember".
            Dim getDataMethodName As String = _projectItem.Kind.ToString() & "_GetDataMember"
            If _projectItem.IsMethodDefined(getDataMethodName) Then
                EmitCode("§t§0(dataMember, data)§n", getDataMethodName)
            Else
                EmitCode("§t' Insert code that returns the Data source here§n")
            End If
            EmitCode("End Sub§n§n")

            EmitCode("Protected Sub DataMemberChanged(dataMember As String) Implements §0.DataMemberChanged§n", Types.IVB6DataSourceClass.Name)
            If _projectItem.IsMethodDefined(getDataMethodName) Then
                ' A change notification is forwarded as a GetDataMember call with both arguments
                ' Nothing, since there is no separate routine for it.
                EmitCode("§t§0(Nothing, Nothing)§n", getDataMethodName)
            Else
                EmitCode("§t' Insert code that notifies that DataMember has changed and recreates bound data.§n")
            End If
            ' The DataMembers collection is created with the instance and exposed read-only
            ' through the interface property.
            EmitCode("End Sub§n§n" _
                   & "Private m_DataMembers As New §0§n" _
                   & "Protected ReadOnly Property DataMembers() As §0 Implements §1.DataMembers§n" _
                   & "§tGet§n" _
                   & "§t§tReturn m_DataMembers§n" _
                   & "§tEnd Get§n" _
                   & "End Property§n§n",
                   Types.VB6DataMembers.Name, Types.IVB6DataSourceClass.Name)

            EmitCode("#End Region§n§n")
        End If

        ' The bound-class members raise BoundPropertyChanged from PropertyChanged, and
        ' CanPropertyChange always returns True.
        If _projectItem.Component.IsSimpleBoundClass() Then
            EmitCode("#Region ""Membros §0""§n§n", Types.IVB6SimpleBoundClass.Name)

            EmitCode("Public Event BoundPropertyChanged As BoundPropertyChangedEventHandler Implements §0.BoundPropertyChanged§n§n" _
                     & "Protected Overridable Function CanPropertyChange(propertyName As String) As Boolean Implements §0.CanPropertyChange§n" _
                     & "§t' Changing a bound property is always allowed§n" _
                     & "§tReturn True§n" _
                     & "End Function§n§n" _
                     & "Protected Overridable Sub PropertyChanged(propertyName As String) Implements §0.PropertyChanged§n" _
                     & "§tRaiseEvent BoundPropertyChanged(Me, New BoundPropertyChangedEventArgs(propertyName))§n" _
                     & "End Sub§n§n", _
                     Types.IVB6SimpleBoundClass.Name)

            EmitCode("#End Region§n§n")
        End If

        ' If the class has bindable properties then implement IVB6BoundControl in the class
        If _projectItem.BindableProperties.Count > 0 Then
            ' The template text holds %GetBoundValue% and %SetBoundValue% placeholders that are
            ' replaced below.
            Dim code As String = ResourceUtils.GetManifestResourceFile("IVB6BoundControl.txt")
            ' These defaults apply when the item has no DataField property: the getter returns
            ' Nothing, the setter does nothing, and the type stays "String".
            Dim getValueCode = "§t§tReturn Nothing"
            Dim setValueCode = "§t§t' Nothing to do"
            Dim convertSymbolType As String = "String"

            If _projectItem.DataFieldProperty.Length > 0 Then
                ' For a DataField property named Text of type String, the getter becomes "Return
                ' <VB6Utils>.BoundPropertyToValue(Me.Text, GetType(String))".
                getValueCode = "§t§tReturn " & Types.VB6Utils.Name & ".BoundPropertyToValue(Me.§0, GetType(§1))"
                setValueCode = "§t§tMe.§0 = " & Types.VB6Utils.Name & ".ValueToBoundProperty(Of §1)(value)"

                ' Any failure while resolving the property's symbol or converting its type is
                ' swallowed, and the conversion type falls back to "String".
                Try
                    Dim symbol As VBSymbol = _projectItem.FindSymbol(_projectItem.DataFieldProperty)
                    If Not symbol Is Nothing Then _
                        convertSymbolType = Me.ConvertSymbolType(symbol)
                Catch ex As Exception

                End Try
            End If

            ' Fully qualified "System.ComponentModel." references in the template are also
            ' rewritten to the simplified namespace form used elsewhere in the output.
            code = code.Replace("%GetBoundValue%", FormatCode(getValueCode, _projectItem.DataFieldProperty, convertSymbolType)) _
                       .Replace("%SetBoundValue%", FormatCode(setValueCode, _projectItem.DataFieldProperty, convertSymbolType)) _
                       .Replace("System.ComponentModel.", SimplifyNamespace("System.ComponentModel"))
            EmitCode(code)
        End If

        ' The push-button implementation is copied verbatim from an embedded resource, with no
        ' substitutions.
        If _projectItem.RendersAsPushButtonControl() Then
            ' Ships an implementation of the ButtonControl values
            EmitCode(ResourceUtils.GetManifestResourceFile("IButtonControl.txt"))
        End If

        ' Output delegates to call events if required
        If _projectItem.GenerateEventDispatchers() Then
            ' One delegate and its dispatcher are emitted for each entry, built from the entry's
            ' key and value.
            For Each instance In _projectItem.EventDelegates
                EmitCode(GenerateDelegateAndDispatcher(instance.Key, instance.Value))
            Next
        End If

        ' This companion class is emitted before the closing End line, so it is nested inside the
        ' generated DataEnvironment type. It returns that type's DefInstance.
        If _projectItem.Kind = ProjectItemKind.DataEnvironment Then
            EmitCode("§n" _
                     & "' this class offers support for DataEnvironment used as design-time data sources§n" _
                     & "§n" _
                     & "Public Class §1§n" _
                     & "§tInherits System.ComponentModel.Component§n" _
                     & "§tImplements §2§n" _
                     & "§n" _
                     & "§tPublic Function GetDataEnvironment() As §3 Implements §2.GetDataEnvironment§n" _
                     & "§t§tReturn §0.DefInstance§n" _
                     & "§tEnd Function§n" _
                     & "End Class§n§n", _
                     _projectItem.Symbol.NetName, _
                     TranslateHelpers.DataEnvironmentDesignTimeName, _
                     Types.IVB6DataEnvironmentInstance.Name, _
                     Types.IVB6DataEnvironment.Name)
        End If

        ' This undoes the increment made by GenerateClassHeader after the type line, so the End
        ' line lands at the type's own indent.
        _codeIndentLevel -= 1
        ' The Module/Class choice must stay identical to the one made in the header, or the End
        ' keyword will not match the opening line.
        EmitCode("§nEnd §0§n", If(_projectItem.Kind = ProjectItemKind.Module OrElse _projectItem.RenderMode = ClassRenderMode.Module, "Module", "Class"))

        If _projectItem.GeneratesInterface() Then
            ' Adjust class code index to let the default implementations before the class itself
            If _projectItem.RenderMode = ClassRenderMode.Interface Then _classCodeBuilder.Length = _classCodeIndex
            ' The interface text begun in the header is emitted whole after the type, followed by
            ' End Interface.
            EmitCode("§n§0End Interface§n§n", _interfaceCode.ToString())
        End If

    End Sub

    ''' <summary>
    ''' Writes everything up to and including the first members of the type. It also leaves
    ''' _codeIndentLevel one level deeper and, for items that generate an interface, leaves an open
    ''' Interface declaration in _interfaceCode.
    ''' </summary>
    Private Sub GenerateClassHeader()
        Dim symbol As VBSymbol = _projectItem.Symbol
        Dim publicClass As Boolean = _projectItem.IsPublicClass
        Dim netClassName As String = _projectItem.GetNetClassName()

        _codeIndentLevel = _projectItem.Symbol.GetIntegerPragma("indentlevel", _codeIndentLevel)

        If _projectItem.Kind = ProjectItemKind.PropertyPage Then
            EmitCode(VBWarning.GetRemarkText(symbol, VB6WarningID.ComplexUpgrade, 0))
        ElseIf _projectItem.Kind = ProjectItemKind.UserDocument Then
            EmitCode(VBWarning.GetRemarkText(symbol, VB6WarningID.UserDocument, 0))
        End If

        ' This position in _codeBuilder, taken before any attribute is written, is what the footer
        ' later uses to cut back the class code in Interface render mode.
        _classCodeIndex = _codeBuilder.Length

        ' Determine whether the class implements ObjectControl
        Dim hasObjectControlInterface As Boolean = False
        ' The interface is recognised under both its bare and its COMSVCSLib-qualified name, and
        ' the loop stops at the first match.
        For Each interfaceName In _projectItem.ImplementedInterfaces
            If IsAnyOf(interfaceName, "ObjectControl", "COMSVCSLib.ObjectControl") Then
                hasObjectControlInterface = True
                Exit For
            End If
        Next

        If _projectItem.IsMtsClass Then
            If hasObjectControlInterface Then EmitCode(VBWarning.GetRemarkText(symbol, VB6WarningID.RemovingObjectControlMethods, 0))
        End If
        EmitCode(GenerateDescriptionText(""))
        EmitCode(GenerateCustomAttributes(symbol))

        If publicClass Then
            ' The ProgId is "<project>.<item>": for a project "Sales" and an item "Invoice" this
            ' gives ProgId("Sales.Invoice").
            EmitCode("<§0ProgId(""§1.§2"")>§n", _
                     SimplifyNamespace("System.Runtime.InteropServices"), _project.Name, _projectItem.Name)

            ' When a companion interface is generated, the interface ID is left out of ComClass
            ' here because the interface carries it in its own Guid attribute.
            EmitCode(GenerateComCompatibilityAttribute(_projectItem.Symbol, _projectItem.GeneratesInterface()))
        End If

        If symbol.IsGlobalClass() Then EmitCode("<§0(GlobalClass:=True)>§n", Types.VB6AnnotationAttributeName)
        If _projectItem.IsMtsClass Then
            EmitCode("<Transaction(TransactionOption.§0)>§n", _projectItem.MtsTransactionMode)
            ' Object pooling is switched off only for MTS classes that implement ObjectControl.
            If hasObjectControlInterface Then EmitCode("<ObjectPooling(Enabled:=False)>§n")
        End If

        If _projectItem.Component.IsPersistable Then EmitCode("<Serializable()>§n")

        If publicClass Then
            ' Generates the VB6ObjectAttribute that will keep the classname when not renamed
            Dim ignoreMembers As String = _projectItem.Symbol.GetTextPragma("ignoremembers", String.Empty)
            If ignoreMembers.Length > 0 Then ignoreMembers = ", IgnoreMembers:=""" & ignoreMembers & """"

            Dim translateProperties = _projectItem.Symbol.GetTextPragma("translateproperties", String.Empty)
            Dim translateEvents As String = _projectItem.Symbol.GetTextPragma("translateevents", String.Empty)
            Dim setPriority As String = _projectItem.Symbol.GetTextPragma("setpriority", String.Empty)

            If _projectItem.RendersAsUserControl Then
                ' For a missing symbol the ?. yields Nothing and the test is false. A mapping is
                ' added only when Locked or Size is declared in the code.
                If _projectItem.Symbol.Symbols("Locked")?.Statement IsNot Nothing Then translateProperties &= ",Locked=Locked6"
                If _projectItem.Symbol.Symbols("Size")?.Statement IsNot Nothing Then translateProperties &= ",Size=Size6"
            End If

            If translateProperties.Length > 0 Then
                ' Mappings are appended with a leading comma, so it is dropped here. For example,
                ' ",Locked=Locked6" alone becomes `, TranslateProperties:="Locked=Locked6"`.
                If translateProperties.StartsWithChar(","c) Then translateProperties = translateProperties.Substring(1)
                translateProperties = ", TranslateProperties:=""" & translateProperties & """"
            End If

            If translateEvents.Length > 0 Then
                If translateEvents.StartsWithChar(","c) Then translateEvents = translateEvents.Substring(1)
                translateEvents = ", TranslateEvents:=""" & translateEvents & """"
            End If
            If setPriority.Length > 0 Then setPriority = ", Priority:=" & setPriority
            ' Arguments §3 to §6 are already either empty or prefixed with a comma, so any
            ' combination of them yields a valid attribute argument list.
            EmitCode("<§0(""§1.§2""§3§4§5§6)>§n", Types.VB6ObjectAttributeName, _project.Name, _projectItem.Name, ignoreMembers, translateProperties, translateEvents, setPriority)
        End If

        If _projectItem.RendersAsUserControl() Then EmitCode("<§0ToolboxItem(True)>§n", SimplifyNamespace("System.ComponentModel"))

        ' When the class is exposed, we need to generate a companion interface that will contain the public methods and property signatures
        If _projectItem.GeneratesInterface() Then
            ' Only public items put the VB6 object attribute and the interface's Guid on the
            ' companion interface.
            If publicClass Then
                AppendCode(_interfaceCode, GenerateVB6ObjectAttribute(symbol))
                AppendCode(_interfaceCode, GenerateComCompatibilityAttribute(symbol, False, True))
            End If

            ' Force the Class suffix when the class is generating an Interface with the same name
            If symbol.TestModifiers(SymbolModifiers.UseClassSuffix) AndAlso _projectItem.RenderMode <> ClassRenderMode.Interface Then
                AppendCode(_interfaceCode, "<§0(UseClassSuffix:=True)>§n", Types.VB6AnnotationAttributeName)
            End If

            ' The interface uses the symbol's NetName while the class line uses GetNetClassName(),
            ' so the two can differ.
            AppendCode(_interfaceCode, "§0Interface §1§n", symbol.ScopeText, symbol.NetName)
        End If

        Dim classTypeName As String = If(_projectItem.Kind = ProjectItemKind.Module OrElse _projectItem.RenderMode = ClassRenderMode.Module, "Module", "Class")

        EmitCode("§0§1 §2§n", symbol.ScopeText, classTypeName, netClassName)

        ' At most one of these clauses is written. MTS classes and DataEnvironments get
        ' IDisposable through their base classes, whose Dispose(disposing) the footer overrides.
        If _projectItem.IsMtsClass Then
            EmitCode("§tInherits ServicedComponent§n")
        ElseIf _projectItem.Kind = ProjectItemKind.DataEnvironment Then
            EmitCode("§tInherits VB6DataEnvironment§n")
        ElseIf _projectItem.ImplementsIDisposable Then
            EmitCode("§tImplements IDisposable§n")
        End If

        ' Implements the interface required by the bindable controls
        If _projectItem.BindableProperties.Count > 0 Then EmitCode("§tImplements §0§n", Types.IVB6BoundControl.Name)

        For Each interfaceName In _projectItem.ImplementedInterfaces
            ' If the interface is not defined in the project then use its full type name
            Dim interfaceSymbol As VBSymbol = _projectItem.FindSymbol(interfaceName, Nothing, True)
            ' Interfaces declared outside this project are written with their full type name so
            ' they resolve without an Imports.
            If Not interfaceSymbol Is Nothing AndAlso Not interfaceSymbol.IsInProject(_project) Then _
                interfaceName = interfaceSymbol.GetTypeFullName(_project)

            ' IDTExtensibility gets an unsupported-interface warning, but the Implements clause is
            ' still written.
            If IsAnyOf(interfaceName, "VBIDE.IDTExtensibility") Then
                EmitCode(VBWarning.GetRemarkText(symbol, VB6WarningID.UnsupportedInterface, 1))
            End If

            EmitCode("§tImplements §0§n", TranslateHelpers.RenameIfReserved(interfaceName))
        Next

        EmitCode(GetUnusedMemberWarning(symbol))
        EmitDelegateDefinitions()
        EmitCode("§n")
        ' Members are written one level deeper; GenerateClassFooter decrements this before the End
        ' line.
        _codeIndentLevel += 1

        If _projectItem.UnsupportedBinaryProperties.Count > 0 Then
            For Each propertyName In _projectItem.UnsupportedBinaryProperties
                EmitCode(VBWarning.GetRemarkText(_projectItem.Symbol, VB6WarningID.UnsupportedBinaryProperty, 0, propertyName))
            Next
            EmitCode("§n")
        End If

        If _projectItem.UnsupportedControls.Count > 0 Then
            Dim controlsHandled As List(Of String) = New List(Of String)
            EmitCode("#Region ""Controles nao suportados""§n§n")

            ' Forms expose these placeholder fields as Friend; all other kinds keep them Private.
            Dim scope As String = If(_projectItem.IsForm, "Friend", "Private")
            For Each unsupportedControl In _projectItem.UnsupportedControls
                EmitCode(VBWarning.GetRemarkText(_projectItem.Symbol, VB6WarningID.UnsupportedControlInstance, 1, unsupportedControl.TypeName))

                ' Names ending in an underscore and exactly three digits are treated as
                ' control-array elements: "Grid_001" and "Grid_002" yield one "Grid As New
                ' <VB6UnsupportedControlArray>()" field, while a plain "Grid" becomes "Grid As
                ' Object".
                Dim unsupportedMatch As Match = Regex.Match(unsupportedControl.NetName, "^(?<name>[\p{L}\d_]+)_\d\d\d$")
                Dim unsupportedName As String = unsupportedMatch.Groups("name").Value

                If Not unsupportedMatch.Success Then
                    EmitCode("§0 §1 As Object§n", scope, unsupportedControl.NetName)
                Else
                    ' controlsHandled keeps each control array declared once, however many of its
                    ' elements appear.
                    If Not controlsHandled.Contains(unsupportedName) Then
                        EmitCode("§0 §1 As New §2()   ' control array§n", scope, unsupportedName, Types.VB6UnsupportedControlArray.Name)
                        controlsHandled.Add(unsupportedName)
                    End If
                End If
            Next
            EmitCode("§n#End Region§n§n")
        End If

        If _projectItem.Kind = ProjectItemKind.DataEnvironment Then
            ' DataEnvironments get their extra header members after the unsupported-control
            ' region.
            GenerateDataEnvironmentHeader()
        End If
    End Sub

    ''' <summary>
    ''' Builds the cleanup body shared by every Dispose and ClearDisposableFields shape the footer
    ''' emits. It writes the terminate call first and the Set-Nothing lines after it, and the result
    ''' may be empty.
    ''' </summary>
    Private Function GenerateCleanupCode() As String

        Dim builder As StringBuilder = New StringBuilder()

        ' Call Class_Terminate if present
        If Not _projectItem.SubTerminateName Is Nothing Then
            Dim terminateName As String = _projectItem.SubTerminateName
            ' User controls always call "UserControl_Terminate", whatever name SubTerminateName
            ' holds. The _VB6 suffix is added in every case.
            If _projectItem.RendersAsUserControl Then terminateName = "UserControl_Terminate"
            AppendCode(builder, "§t§0_VB6()§n", terminateName)
        End If

        ' Set to Nothing the declared instances that are not destroyed automatically by the GC
        AppendCode(builder, GenerateSetNothingCode(_projectItem.Symbol, 2))
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Looks up COM identifiers by the symbol's VB6 name and returns an empty string when the
    ''' project has none for it, so callers can emit the result unconditionally.
    ''' </summary>
    Private Function GenerateComCompatibilityAttribute(ByVal symbol As VBSymbol, Optional ByVal omitInterfaceID As Boolean = False, Optional ByVal useInterfaceID As Boolean = False) As String
        Dim comInfo As VBProject.ComClassInfo = Nothing
        _project.ComClassInfos.TryGetValue(symbol.Name, comInfo)
        If comInfo Is Nothing Then Return String.Empty

        ' Enums and user-defined types get a Guid built from ClassID, whatever the two optional
        ' flags say.
        If symbol.IsKindOf(SymbolKind.Enum, SymbolKind.Type) Then
            Return FormatCode("<§0Guid(""§1"")>§n", SimplifyNamespace("System.Runtime.InteropServices"), comInfo.ClassID)
        End If

        ' this attribute is used in the class itself and the public interface
        If useInterfaceID Then
            Return FormatCode("<§0Guid(""§1"")>§n", SimplifyNamespace("System.Runtime.InteropServices"), comInfo.InterfaceID)

        Else
            ' With omitInterfaceID, the middle ComClass argument is an empty string while the
            ' class and events IDs are still written.
            Dim interfaceID As String = If(omitInterfaceID, String.Empty, comInfo.InterfaceID)
            Return FormatCode("<ComClass(""§0"", ""§1"", ""§2"")>§n", comInfo.ClassID, interfaceID, comInfo.EventsID)
        End If

    End Function

    ''' <summary>
    ''' Returns an initializer fragment, beginning with " = ", that is appended after a declaration.
    ''' </summary>
    Public Function GenerateCreateArrayCall(ByVal symbol As VBSymbol) As String
        Dim netType As String = ConvertSymbolType(symbol)
        Dim boundary As String

        ' With zero or shifted bounds a 0 lower bound is inserted before each dimension. If
        ' ConvertIndices returned "10,20", the result is "0, 10,0 ,20", i.e. the pairs (0,10) and
        ' (0,20).
        If symbol.TestModifiers(SymbolModifiers.UseZeroLBound) OrElse symbol.TestModifiers(SymbolModifiers.UseShiftedBounds) Then
            boundary = ConvertIndices(symbol, False)
            ' add the lower bound
            boundary = "0, " & boundary.Replace(",", ",0 ,")
        Else
            boundary = ConvertIndices(symbol, True)
        End If

        Return FormatCode(" = CreateArray6(Of §0)(§1)", netType, boundary)
    End Function

    Private Function GenerateCustomAttributes(ByVal symbol As VBSymbol, Optional sameLine As Boolean = False) As String
        Dim builder As Text.StringBuilder = New StringBuilder()
        For Each pragma As VBPragma In symbol.Pragmas
            If pragma.Name = "addattribute" Then
                Dim text As String = pragma.Text
                ' Missing angle brackets are added, so "Obsolete()" becomes "<Obsolete()>".
                If Not text.StartsWithChar("<"c) Then text = "<" + text
                If Not text.EndsWithChar(">"c) Then text = text + ">"
                builder.Append(text)
                If sameLine Then Exit For
                builder.Append(vbCrLf)

            ElseIf pragma.Name = "netname" Then
                builder.Append(FormatCode("<§0(""§1"")>", Types.VB6NameAttributeName, symbol.Name))
                builder.Append(vbCrLf)
            End If
        Next

        Return builder.ToString()
    End Function


End Class
