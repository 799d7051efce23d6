Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports VBMigration.ExternalObjectsHelpers
Imports VBMigration.ParseHelpers
Imports VBLibrary
Imports VBMigration.SpecialRulesManager
Imports VBMigration.TranslateHelpers
Imports VBMigration.VBSymbols

<DebuggerDisplay("{Name} [{Kind}]")>
Public Class VBSymbol
    Implements ICloneable

#Region "Public Fields"
    Public CodeMetrics As VBCodeMetrics
    Public Kind As SymbolKind = SymbolKind.Unknown
    Public Modifiers As SymbolModifiers
    Public Name As String
    Public NetType As Type
    Public Parent As VBSymbol
    Public Scope As SymbolScope
    Public ReadOnly Statement As VBStatement
    Public TypeSymbol As VBSymbol
    ''' <summary>
    ''' Value starts as String.Empty, not Nothing. Checks for "no explicit value" must allow for
    ''' both.
    ''' </summary>
    Public Value As Object = String.Empty
#End Region

#Region "Private Fields"
    Private _assumedType As String
    Private _isAssigned As Boolean?
    Private _isVariantScalar As Boolean?
    Private _netName As String
    Private _pragmas As VBPragmaCollection
    Private _referencedSymbols As VBSymbolCollection
    Private _referencingSymbols As VBSymbolCollection
    Private _symbols As VBSymbolCollection
    Private _typeName As String = String.Empty
#End Region

#Region "Constructors"
    Public Sub New(ByVal name As String, ByVal kind As SymbolKind)
        Me.New(name, kind, Nothing)
    End Sub

    Public Sub New(ByVal name As String, ByVal kind As SymbolKind, ByVal value As Object)
        Me.New(name, kind, value, Nothing)
    End Sub

    Public Sub New(ByVal name As String, ByVal kind As SymbolKind, ByVal value As Object, ByVal netType As Type)
        ' For literals without a NetType, the type is inferred from the literal text.
        If netType Is Nothing AndAlso kind = SymbolKind.Literal AndAlso name.Length > 0 Then
            netType = GetConstantType(name)
        End If

        Me.Name = name
        Me.Kind = kind
        Me.Value = value
        Me.NetType = netType

        ' per i simboli predefiniti, definisce le relazioni di tipo
        If netType Is Types.Short Then
            Me.TypeSymbol = VB6Integer
        ElseIf netType Is Types.Integer Then
            Me.TypeSymbol = VB6Long
        ElseIf netType Is Types.Double Then
            Me.TypeSymbol = VB6Double
        ElseIf netType Is Types.Boolean Then
            Me.TypeSymbol = VB6Boolean
        ElseIf netType Is Types.String Then
            Me.TypeSymbol = VB6String
        ElseIf netType Is Types.Date Then
            Me.TypeSymbol = VB6Date
        ElseIf netType Is Types.Object Then
            Me.TypeSymbol = VB6Object
        End If
    End Sub

    Public Sub New(ByVal name As String, ByVal statement As VBStatement, ByVal parent As VBSymbol, ByVal kind As SymbolKind)
        Me.New(name, statement, parent, kind, SymbolScope.None)
    End Sub

    Public Sub New(ByVal name As String, ByVal statement As VBStatement, ByVal parent As VBSymbol, ByVal kind As SymbolKind, ByVal scope As SymbolScope)
        Me.New(name, statement, parent, kind, scope, SymbolModifiers.None)
    End Sub

    Public Sub New(ByVal name As String, ByVal statement As VBStatement, ByVal parent As VBSymbol, ByVal kind As SymbolKind, ByVal scope As SymbolScope, ByVal modifiers As SymbolModifiers)
        Me.New(name, statement, parent, kind, scope, modifiers, Nothing)
    End Sub

    Public Sub New(ByVal name As String, ByVal statement As VBStatement, ByVal parent As VBSymbol, ByVal kind As SymbolKind, ByVal scope As SymbolScope, ByVal modifiers As SymbolModifiers, ByVal implicitTypes() As String)
        '' se l'ambito non è specificato, applica quello di default per il tipo di simbolo
        If scope = SymbolScope.None Then
            Select Case kind
                Case SymbolKind.Type, SymbolKind.Enum
                    ' UDTs are implicitly public
                    scope = SymbolScope.Public

                Case SymbolKind.Sub, SymbolKind.Function, SymbolKind.PropertyGet, _
                    SymbolKind.PropertyLet, SymbolKind.PropertySet, SymbolKind.Event
                    ' methods and properties are implicitly public
                    scope = SymbolScope.Public

                Case SymbolKind.Const
                    ' le costanti al di fuori dei blocchi di codice sono implicitamente private
                    If parent IsNot Nothing AndAlso Not parent.IsCodeBlock Then
                        scope = SymbolScope.Private
                    End If
            End Select
        End If

        ' aggiorna le proprietà
        Me.Name = name
        Me.Statement = statement
        Me.Parent = parent
        Me.Kind = kind
        Me.Scope = scope
        Me.Modifiers = modifiers

        '' aggiunge il simbolo tra quelli figli della parent e dello statement
        If parent IsNot Nothing Then parent.Symbols.Add(Me)
        If statement IsNot Nothing Then statement.Symbols.Add(Me)

        ' se il tipo è richiesto, prova a interpretare
        '' il carattere trailer sul nome e a modificare di conseguenza Name e TypeName
        If IsTypeRequired() AndAlso Me.Name.Length > 0 Then
            ' per le costanti deve rinunciare ad applicare un eventuale tipo implicito
            If Me.Kind = SymbolKind.Const Then implicitTypes = Nothing
            ' For constants the implicit DefType types are discarded. Only a type character on the
            ' name counts.
            Me.TypeName = TypeCharToTypeName(Me.Name, implicitTypes)
        End If
    End Sub
#End Region

#Region "Public Methods"
    Public Sub AddReferencedSymbol(ByVal symbol As VBSymbol)
        ' Reference lists are created on first use. Referencing symbols drive IsReferenced and
        ' type inference. Referenced symbols drive IsAssigned.
        If _referencedSymbols Is Nothing Then _referencedSymbols = New VBSymbolCollection
        _referencedSymbols.AddIfMissing(symbol)
    End Sub

    Public Sub AddReferencingSymbol(ByVal symbol As VBSymbol)
        If _referencingSymbols Is Nothing Then _referencingSymbols = New VBSymbolCollection
        _referencingSymbols.AddIfMissing(symbol)
    End Sub

    Public Function ArrayIndices() As VBArgument()
        Return TryCast(Value, VBArgument())
    End Function

    ' legge il rank dell'array dalla proprietà Value
    Public Function ArrayRank() As Integer
        If Not IsArray() Then Return -1

        If IsUnitializedArray() Then
            Return CInt(Value)
        Else
            Dim arr As Array = TryCast(Value, Array)
            If arr Is Nothing Then
                ' unbounded array
                Return 0
            Else
                ' la dimensione dell'array è un multiplo di 2
                Return arr.Length \ 2
            End If
        End If
    End Function

    ' restituisce True se il simbolo può essere referenziato tramite late binding,
    ' come in SrcObj.SymbolName = value
    Public Function CanBeReferencedViaLateBinding() As Boolean
        ' un simbolo definito all'interno di un modulo non può essere referenziato tramite late binding
        If Parent IsNot Nothing AndAlso Parent.Kind = SymbolKind.Module Then Return False
        ' Class variables are reachable late bound only when explicitly Public.
        If Me.Kind = SymbolKind.ClassVar Then Return Scope = SymbolScope.Public
        If Not IsCodeBlock() Then Return False
        Return Not Me.IsDeclare AndAlso _
            (Me.Scope = SymbolScope.Public OrElse Me.Scope = SymbolScope.None)
    End Function

    ' restituisce True per la proprietà Value dei Field di DAO e ADODB
    Public Function CannotContainObjectReferences() As Boolean
        Return Name = "Value" AndAlso Parent IsNot Nothing AndAlso Parent.Name = "Field" AndAlso Parent.Parent IsNot Nothing _
            AndAlso Parent.Parent.Name.IsAnyOf("DAO", "ADODB")
    End Function

    ' toglie i bit passati nel parametro bits
    Public Sub ClearModifiers(ByVal bits As SymbolModifiers)
        Modifiers = Modifiers And Not bits
    End Sub

    Public Function Clone() As VBSymbol
        Return CType(Me.ObjectClone, VBSymbol)
    End Function

    ''' <summary>
    ''' Parameter names are not compared. symbol must not be Nothing.
    ''' </summary>
    Public Function CompareSignature(ByVal symbol As VBSymbol, ByVal includeByRefByVal As Boolean) As Boolean
        If Me.Kind <> symbol.Kind Then Return False
        If Me.ParametersCount <> symbol.ParametersCount Then Return False

        ' per le funzioni confronta il tipo di ritorno
        If Me.IsFunction() AndAlso Me.TypeName <> symbol.TypeName Then Return False

        ' confronta i parametri
        For i As Integer = 0 To Me.ParametersCount - 1
            Dim param1 As VBSymbol = Me.Parameters(i)
            Dim param2 As VBSymbol = symbol.Parameters(i)
            If param1.TypeName <> param2.TypeName Then Return False
            ' A parameter without the ByVal bit (implicit ByRef) differs from an explicit ByVal.
            If includeByRefByVal AndAlso param1.TestModifiers(SymbolModifiers.ByVal) <> param2.TestModifiers(SymbolModifiers.ByVal) Then Return False
        Next

        Return True
    End Function

    Public Function CompareSignatures(ByVal symbolList As List(Of VBSymbol), ByVal includeByRefByVal As Boolean) As List(Of VBSymbol)
        Dim result As New List(Of VBSymbol)

        For Each symbol As VBSymbol In symbolList
            If CompareSignature(symbol, includeByRefByVal) Then result.Add(symbol)
        Next

        ' restituisce la lista di simboli aventi la stessa firma
        Return result
    End Function

    '' usa la reflection sul tipo .NET passato nel parametro
    '' per creare simboli figli, simboli parametri e relativi tipi.
    Friend Sub CreateChildSymbols(ByVal ty As Type)
        CreateChildSymbols(ty, Nothing, String.Empty)
    End Sub

    '' se il parametro reInheritedMembers è diverso da Nothing, esclude tutti i membri
    '' che non corrispondono all'espressione regolare
    Private Sub CreateChildSymbols(ByVal ty As Type, ByVal reInheritedMembers As Regex, ByVal defaultMemberName As String)
        ' salva l'assembly in esame
        Dim save As Assembly = GlobalAssemblyUnderExamination
        ' GetMemberTypeException reports this assembly's name and location, so it must be set
        ' before any member type is read.
        GlobalAssemblyUnderExamination = ty.Assembly

        Dim attr1 As VB6ObjectAttribute = GetCustomAttribute(Of VB6ObjectAttribute)(ty)
        If attr1 IsNot Nothing Then
            ' The attribute's default member overrides the inherited one. It is also passed on to
            ' base types.
            defaultMemberName = attr1.DefaultMember
        End If

        '' per le interfacce COM usa la relativa CoClass
        If ty.IsInterface AndAlso GetCustomAttribute(Of CoClassAttribute)(ty) IsNot Nothing AndAlso _
            GetCustomAttribute(Of ComImportAttribute)(ty) IsNot Nothing Then
            ' A COM interface with CoClass and ComImport is read through its coclass.
            ty = GetCustomAttribute(Of CoClassAttribute)(ty).CoClass
        End If

        ' determina se la classe è una COM Class che implementa constants
        Dim comClassWithConstants As Boolean = IsComClassWithConstants(ty)

        '' crea un nuovo simbolo per ogni membro .NET e lo accoda a Symbols
        Const BindFlags As BindingFlags = BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.Instance
        Dim bf As BindingFlags = BindFlags
        '' in .NET i membri Constant appaiono come statici
        If ty.IsEnum OrElse comClassWithConstants OrElse IsLibraryName(ty.FullName) Then
            bf = bf Or BindingFlags.Static
        End If
        '' include anche i membri non pubblici quando si accede a Type di UserControl
        If ty Is DefaultUserControlType Then bf = bf Or BindingFlags.NonPublic

        '' cerca tutti i membri il tipo .NET
        Dim miArray As MemberInfo()
        ' If reflection fails, the whole type is skipped and a trace is written.
        Try
            miArray = ty.GetMembers(bf)
        Catch ex As Exception
            DebugHelpers.Trace("{0} while exploring type {1}", ex.Message, ty.FullName)
            GlobalAssemblyUnderExamination = save
            Exit Sub
        End Try

        Dim memberDictionary As New StringDictionary(Of List(Of VBSymbol))

        '' per ogni membro individuato, aggiunge un simbolo a Symbols
        For Each mi As MemberInfo In miArray
            Try
                '' se richiesto, esclude i membri non desiderati
                If reInheritedMembers IsNot Nothing AndAlso Not reInheritedMembers.IsMatch(mi.Name) Then Continue For

                Dim symb As VBSymbol = Nothing
                Dim pia As ParameterInfo() = Nothing    ' info sui parametri

                '' verifica se il membro ha un attributo Annotation o Name
                Dim attr As VB6AnnotationAttribute = GetCustomAttribute(Of VB6AnnotationAttribute)(mi)
                Dim nameAttr As VB6NameAttribute = GetCustomAttribute(Of VB6NameAttribute)(mi)
                Dim netName As String = Nothing
                Dim vb6Name As String = mi.Name
                ' With VB6NameAttribute, the .NET member name goes to NetName and the VB6 name
                ' becomes the symbol's Name.
                If nameAttr IsNot Nothing Then
                    netName = vb6Name
                    vb6Name = nameAttr.Name
                End If

                '' i campi Enum e Const sono considerati EnumItem
                If TypeOf mi Is FieldInfo Then
                    Dim fi As FieldInfo = CType(mi, FieldInfo)
                    '' salta i campi privati e quelli speciali
                    If fi.IsSpecialName OrElse Not fi.IsPublic Then Continue For

                    If ty.IsEnum Then
                        '' gestisce gli enumerati VB6
                        symb = New VBSymbol(vb6Name, Nothing, Me, SymbolKind.EnumItem) With {.NetName = netName, .NetType = Types.Short}
                        Dim lValue As Long = CType(System.Enum.Parse(ty, mi.Name, True), Long)
                        If lValue >= Int32.MinValue AndAlso lValue <= Int32.MaxValue Then
                            symb.Value = CInt(lValue)
                        Else
                            symb.Value = lValue
                        End If

                    ElseIf comClassWithConstants Then
                        '' gestisce le COM Class che implementano enumerati
                        symb = New VBSymbol(vb6Name, Nothing, Me, SymbolKind.EnumItem) With {.NetName = netName, .NetType = Me.GetMemberType(ty, fi)}
                        symb.Value = GetConstantValue(fi, symb.NetType)

                    Else
                        '' gestisce le strutture Type, costanti e campi statici
                        symb = New VBSymbol(vb6Name, Nothing, Me, SymbolKind.ClassVar) With {.NetName = netName, .NetType = Me.GetMemberType(ty, fi)}
                        If fi.IsStatic AndAlso fi.IsLiteral Then
                            ' in VB6 le costanti possono figurare come membri di structures
                            symb.Value = GetConstantValue(fi, symb.NetType)
                        End If
                    End If

                ElseIf TypeOf mi Is PropertyInfo Then
                    Dim pi As PropertyInfo = CType(mi, PropertyInfo)
                    Dim p0 As MethodInfo = pi.GetAccessors(True)(0)
                    '' esclude le property private e quelle tradotte tramite attributo
                    If pi.IsSpecialName OrElse (Not p0.IsPublic AndAlso Not p0.IsFamily) OrElse attr1 IsNot Nothing AndAlso _
                        FindNameInPairList(attr1.TranslateProperties, pi.Name, True, Nothing) IsNot Nothing _
                    Then Continue For

                    symb = New VBSymbol(vb6Name, Nothing, Me, SymbolKind.Property) With {.NetName = netName, .NetType = Me.GetMemberType(ty, pi)}

                    '' annota i parametri di indice
                    pia = pi.GetIndexParameters

                    If Not pi.CanWrite Then symb.SetModifiers(SymbolModifiers.ReadOnly)

                    '' in un Type la Property è in effetti un membro Public
                    If Me.Kind = SymbolKind.Type Then
                        ' In a Type, a property is a plain member without index parameters.
                        symb.Kind = SymbolKind.ClassVar
                        pia = Nothing
                    End If

                ElseIf Me.Kind = SymbolKind.Type Then
                    '' per le strutture Type sono presi in esame soltanto i campi e le property
                    Continue For

                ElseIf TypeOf mi Is MethodInfo Then
                    Dim mt As MethodInfo = CType(mi, MethodInfo)
                    '' esclude i metodi privati e quelli speciali
                    If mt.IsSpecialName OrElse Not mt.IsPublic AndAlso Not mt.IsFamily Then Continue For

                    ' restituisce Sub o Function
                    Dim ty2 As Type = Me.GetMemberType(ty, mt)
                    '' annota i parametri del metodo
                    pia = mt.GetParameters
                    '' crea il simbolo
                    If ty2.FullName = "System.Void" Then
                        symb = New VBSymbol(vb6Name, Nothing, Me, SymbolKind.Sub)
                    Else
                        symb = New VBSymbol(vb6Name, Nothing, Me, SymbolKind.Function) With {.NetType = ty2}
                    End If
                    symb.NetName = netName

                    '' annota se il metodo fa parte di Graphic API
                    If attr IsNot Nothing AndAlso attr.GraphicMethod Then
                        symb.SetModifiers(SymbolModifiers.GraphicMethod)
                    End If

                ElseIf TypeOf mi Is EventInfo Then
                    Dim ei As EventInfo = CType(mi, EventInfo)
                    If ei.IsSpecialName Then Continue For

                    Dim memberName As String = ei.Name
                    If attr1 IsNot Nothing Then
                        memberName = FindNameInPairList(attr1.TranslateEvents, ei.Name, True, ei.Name)
                    End If
                    symb = New VBSymbol(memberName, Nothing, Me, SymbolKind.Event)
                    ' Event parameters come from the delegate's Invoke signature.
                    pia = ei.EventHandlerType.GetMethod("Invoke").GetParameters()
                End If

                If symb IsNot Nothing Then
                    '' crea i simboli figli di symb, corrispondenti ai parametri
                    CreateParametersSymbols(pia, symb)

                    ' After this, NetType never holds an array type. The Array modifier records it
                    ' instead.
                    If symb.NetType IsNot Nothing AndAlso symb.NetType.IsArray Then
                        ' aggiunge SymbolModifiers.Array e usa il tipo dell'elemento
                        symb.SetModifiers(SymbolModifiers.Array)
                        symb.NetType = symb.NetType.GetElementType()
                    End If

                    If IsExternal() Then symb.SetModifiers(SymbolModifiers.External)

                    ' marca il default member oppure l'Enumerator
                    Dim attrDispId As DispIdAttribute = GetCustomAttribute(Of DispIdAttribute)(mi)
                    ' DispId 0 marks the COM default member and DispId -4 the enumerator. A match
                    ' on the attribute's DefaultMember name also marks the default.
                    If defaultMemberName = symb.Name OrElse attrDispId IsNot Nothing AndAlso attrDispId.Value = 0 Then
                        symb.SetModifiers(SymbolModifiers.Default)
                    ElseIf attrDispId IsNot Nothing AndAlso attrDispId.Value = -4 Then
                        symb.SetModifiers(SymbolModifiers.Enumerator)
                    End If

                    '' aggiunge l'eventuale attributo VB6TranslateAttribute
                    Dim attrTrans As VB6TranslateAttribute = GetCustomAttribute(Of VB6TranslateAttribute)(mi)
                    If attrTrans IsNot Nothing Then
                        ' The translate attribute replaces Value. The previous constant value is
                        ' kept in ConstantValue, and GetNetName reads the attribute back from
                        ' Value.
                        attrTrans.ConstantValue = symb.Value
                        symb.Value = attrTrans
                    End If

                    '' se il simbolo ha warning annessi, aggiunge il warning a SymbolWithWarnings
                    Dim warning As VB6WarningID = Nothing
                    ' A warning from the annotation wins over one from the translate attribute.
                    If attr IsNot Nothing Then warning = attr.WarningID
                    If warning = Nothing AndAlso attrTrans IsNot Nothing Then warning = attrTrans.WarningID
                    If warning <> Nothing Then
                        ' recupera il progetto corrente
                        Dim prj As VBProject = TryCast(Me.Parent.Value, VBProject)
                        If prj Is Nothing Then prj = CType(Me.Parent.Value, VBProjectReference).Project
                        ' aggiunge il simbolo e il warning alla tabella
                        SyncLock prj.Solution.Locker
                            prj.SymbolWithWarnings.Add(symb, warning)
                        End SyncLock
                    End If

                    '' se il simbolo è il default member, crea un membro aggiuntivo
                    '' senza nome che rappresenta la property default
                    If symb.IsDefaultMember AndAlso symb.Kind = SymbolKind.Property Then
                        Dim p As New VBSymbol(String.Empty, Nothing, Me, symb.Kind, symb.Scope, symb.Modifiers) With {.NetType = symb.NetType}
                        CreateParametersSymbols(pia, p)
                        Me.Symbols.Add(p)
                    End If
                End If
            Catch ex As Exception
                DebugHelpers.Trace(1, "{0} while exploring member {1}.{2}", ex.Message, ty.FullName, mi.Name)
            End Try
        Next

        '' gestisce le caratteristiche della definizione typelib
        ParseTypeInTypeLib(Me, ty)

        '' se la classe corrente ha un tipo base, lo analizza ricorsivamente
        Dim tyBase As Type = ty.BaseType
        If tyBase IsNot Nothing AndAlso tyBase IsNot Types.Object Then
            If attr1 IsNot Nothing OrElse DefaultControlType.IsAssignableFrom(tyBase) OrElse _
                Types.MenuStrip.IsAssignableFrom(tyBase) OrElse Types.ToolStripItem.IsAssignableFrom(tyBase) OrElse _
                Types.VB6ControlWrapper.IsAssignableFrom(tyBase) OrElse Types.VB6Component.IsAssignableFrom(tyBase) OrElse _
                tyBase.IsGenericType OrElse IsVBPowerPackType(tyBase) _
            Then
                ' GetMembers uses DeclaredOnly, so inherited members appear only through this
                ' recursion. Only the base-type families listed above are walked. The default
                ' member name found so far is passed down.
                CreateChildSymbols(tyBase, reInheritedMembers, defaultMemberName)
            End If
        End If

        '' rilegge le informazioni dei membri rinominati nel relativo attributo
        If attr1 IsNot Nothing AndAlso attr1.TranslateMembers.Length > 0 Then
            For Each m As Match In Regex.Matches(attr1.TranslateMembers, "\b(?<old>\w+)=(?<new>\w+)\b")
                Dim oldName As String = m.Groups("old").Value
                Dim newName As String = m.Groups("new").Value
                Dim old As VBSymbol = Me.Symbols(oldName)
                Dim symbol As VBSymbol = Me.Symbols(newName)
                ' deve trovare il simbolo ed evitare l'eventuale collisione prima di sostituire il nome
                If symbol IsNot Nothing AndAlso (old Is Nothing OrElse old.Kind <> symbol.Kind) Then
                    symbol.Name = oldName
                End If
            Next
        End If

        GlobalAssemblyUnderExamination = save
    End Sub

    ' copia tutte le informazioni dal simbolo corrente, ma non crea simboli figli
    Public Function CreateCloneSymbol(ByVal name As String, ByVal parentSymbol As VBSymbol) As VBSymbol
        Return CreateCloneSymbol(name, parentSymbol, False)
    End Function

    ' copia tutte le informazioni dal simbolo corrente, ma non crea simboli figli.
    ' include anche i Parameters se il flag è TRUE
    Public Function CreateCloneSymbol(ByVal name As String, ByVal parentSymbol As VBSymbol, ByVal includeParameters As Boolean) As VBSymbol
        Dim res As New VBSymbol(name, Nothing, parentSymbol, Me.Kind, Me.Scope, Me.Modifiers) With {.TypeName = Me.TypeName, .TypeSymbol = Me.TypeSymbol, .Value = Me.Value}

        If includeParameters Then
            For Each param As VBSymbol In Me.Parameters
                ' Each parameter clone registers itself under res in the constructor.
                param.CreateCloneSymbol(param.Name, res)
            Next
        End If

        Return res
    End Function

    '' crea i figli del simbolo corrente come ParameterInfo descritti dalla collection infos
    Private Sub CreateParametersSymbols(ByVal infos As ParameterInfo(), ByVal parentSymbol As VBSymbol)
        If infos Is Nothing Then Exit Sub

        For Each p As ParameterInfo In infos
            ' Unnamed parameters are skipped, so ParametersCount can be smaller than infos.Length.
            If p.Name Is Nothing Then Continue For

            Dim isByRef As Boolean = False

            ' crea il parametro aggiuntivo
            Dim symb As New VBSymbol(p.Name, Nothing, parentSymbol, SymbolKind.Parameter, SymbolScope.None, SymbolModifiers.External) With {.NetType = p.ParameterType}

            If symb.NetType.IsByRef Then
                ' modifica il tipo e annota il parametro
                isByRef = True
                ' A ByRef type is T&, and GetElementType gives T.
                symb.NetType = symb.NetType.GetElementType
                Dim inAttr As InAttribute = GetCustomAttribute(Of InAttribute)(p)
                Dim outAttr As OutAttribute = GetCustomAttribute(Of OutAttribute)(p)
                ' marca il parametro se ha il solo attributo [Out]
                If inAttr Is Nothing AndAlso outAttr IsNot Nothing Then symb.SetModifiers(SymbolModifiers.GraphicMethod)
            End If

            '' annota se è un parametro array
            If symb.NetType.IsArray Then
                symb.SetModifiers(SymbolModifiers.Array)
                symb.NetType = symb.NetType.GetElementType
                ' annota se ha l'attributo ParamArray
                If System.Attribute.IsDefined(p, Types.ParamArrayAttribute) Then
                    symb.SetModifiers(SymbolModifiers.ParamArray)
                End If
            End If

            '' annota se il parametro è ByVal o ByRef
            symb.SetModifiers(If(isByRef, SymbolModifiers.ByRef, SymbolModifiers.ByVal))

            ' se ha il valore di default, lo assegna
            If p.IsOptional Then
                symb.SetModifiers(SymbolModifiers.Optional)
                ' Value holds default text, not a value. Nothing becomes "Nothing", strings are
                ' quoted, and a Missing default is stored through ToString.
                If p.DefaultValue Is Nothing Then
                    symb.Value = "Nothing"
                ElseIf symb.NetType Is Types.String AndAlso Not TypeOf p.DefaultValue Is Missing Then
                    ' racchiude tra virgolette i default di tipo stringa
                    symb.Value = EmbedInQuotes(p.DefaultValue.ToString(), False)
                Else
                    symb.Value = p.DefaultValue.ToString
                End If
            End If

            '' aggiunge il simbolo del parametro a quelli del padre, ma solo se non esiste
            '' già un simbolo omonimo
            If Not parentSymbol.Symbols.Contains(symb) Then parentSymbol.Symbols.Add(symb)
        Next
    End Sub

    '' restituisce il simbolo del tipo assunto, tenendo conto del pragma assumetype
    Public Function EvalAssumedTypeSymbol(ByVal prjItem As VBProjectItem) As VBSymbol
        Dim symbType As VBSymbol = EvalTypeSymbol(prjItem)
        ' assumetype changes only the returned symbol, and only when that type is found.
        ' TypeSymbol keeps the declared type.
        Dim newType As String = GetTextPragma("assumetype", String.Empty)
        If newType.Length > 0 Then
            Dim newSymbType As VBSymbol = prjItem.FindTypeSymbol(newType, Nothing)
            If newSymbType IsNot Nothing Then symbType = newSymbType
        End If
        Return symbType
    End Function

    '' restituisce il tipo dedotto per il simbolo, eventualmente diverso da typeName
    Public Function EvalInferredTypeName(ByVal prjItem As VBProjectItem) As String
        Return EvalInferredTypeName(prjItem, Nothing)
    End Function

    ''' <summary>
    ''' typeIsModified is read before the inner call because that call may add Me to InferredTypes.
    ''' TypeSymbol is therefore updated only on the pass that first infers the type, never on later
    ''' cached returns.
    ''' </summary>
    Public Function EvalInferredTypeName(ByVal prjItem As VBProjectItem, ByVal typeName As String) As String
        Dim typeIsModified As Boolean = prjItem.InferredTypes.ContainsKey(Me)
        Dim newTypeName As String = EvalInferredTypeName(prjItem, typeName, Nothing)

        ' se il nuovo tipo è diverso, localizza e memorizza il simbolo
        If typeName <> newTypeName AndAlso Not typeIsModified Then
            newTypeName = TranslateNetTypeName(newTypeName)
            Dim newSymbType As VBSymbol = prjItem.FindTypeSymbol(newTypeName, Nothing)
            If newSymbType IsNot Nothing Then Me.TypeSymbol = newSymbType
        End If

        ' se il tipo è una classe di un altro progetto, lo qualifica con il nome del progetto
        If (typeName <> newTypeName AndAlso TypeSymbol IsNot Nothing AndAlso Not TypeSymbol.Name.IsAnyOf("Variant", "Object", "Control", "Form", "MDIForm") AndAlso TypeSymbol.Kind = SymbolKind.Class AndAlso TypeSymbol.GetProjectSymbol IsNot Nothing AndAlso TypeSymbol.GetProjectSymbol IsNot GetProjectSymbol) Then
            newTypeName = ConvertTypeNameToNetTypeName(OutputCode.FormatCode("§0.§1", TypeSymbol.GetProjectSymbol.Name, TypeSymbol.Name))
        End If

        Return newTypeName
    End Function

    '' itera le istruzioni in cerca di assegnazioni o passaggi per riferimento per stabilire un
    '' type name alternativo. Interrompe non appena trova una istruzione end sub/function/property.
    '' Se il tipo non può essere dedotto restituisce String.Empty
    Private Function EvalInferredTypeName(ByVal methodSymbol As VBSymbol, ByVal typeName As String, ByVal pendingSymbols As Stack(Of VBSymbol)) As String
        Dim prjItemSymbol As VBSymbol = methodSymbol.GetProjectItemSymbol
        If prjItemSymbol Is Nothing Then Return typeName

        Dim prjItem As VBProjectItem = prjItemSymbol.GetProjectItem
        If prjItem Is Nothing Then Return typeName

        Dim proc As VBProcedure = prjItem.GetProcInfo(methodSymbol)
        Dim reGettingObjectValue As New Regex("\b" & Me.Name & "\b", RegexOptions.IgnoreCase)
        Dim reSettingObjectValue As New Regex("^[ \t]*" & Me.Name & "\s*=", RegexOptions.IgnoreCase)
        ' Object-like uses are: the name followed by '.' or '(', "name Is", or the name passed to
        ' IsObject, IsNothing, TypeName or VarType.
        Dim reIsObject As New Regex(OutputCode.FormatCode("(\b§0[.(]|\b§0\s+Is\s+|(IsObject|IsNothing|TypeName|VarType)\(§0\))", Me.Name), RegexOptions.IgnoreCase)
        For k As Integer = proc.StatIndex + 1 To prjItem.Statements.Count - 1
            Dim stat As VBStatement = prjItem.Statements(k)

            ' esce non appena trova la fine della procedura
            If stat.Keyword.IsAnyOf("end sub", "end function", "end property") Then Exit For

            ' salta le istruzioni che non contengono il simbolo
            If Not reGettingObjectValue.IsMatch(stat.CodeText) Then Continue For

            ' altrimenti gestisce le istruzioni con argomenti
            Dim argsCount As Integer = 0
            If stat.HasArguments Then argsCount = stat.Arguments.Count

            Select Case stat.Keyword
                Case "let", "let§", "set"
                    ' When Me is assigned but the statement was not split into arguments, no type
                    ' can be inferred.
                    If argsCount < 2 Then
                        ' senza argomenti non c'è alcuna informazione di tipo
                        If Not reSettingObjectValue.IsMatch(stat.CodeText) Then Exit Select
                        Return String.Empty
                    End If

                    Dim arg2 As VBArgument = stat.Arguments(0)
                    Dim deepArg As VBArgument = Nothing
                    ' Only assignments whose target is Me itself count, not a member or element of
                    ' Me.
                    If arg2.GetRightmostOperand(deepArg).Symbol IsNot Me Then Exit Select

                    ' gestisce correttamente gli assegnamenti multipli
                    pendingSymbols.Push(Me)
                    typeName = PromoteTypeName(typeName, stat.Arguments(1).GetTypeName(prjItem, pendingSymbols), False, methodSymbol)
                    pendingSymbols.Pop()

                    ' se ha assegnato un oggetto in modalità SET usa il tipo Object
                    If stat.Keyword = "set" AndAlso (typeName = "Variant" OrElse IsScalarVB6Type(typeName)) Then
                        typeName = "Object"
                    End If

                Case "lset", "rset"
                    If argsCount < 2 Then
                        ' senza argomenti non c'è alcuna informazione di tipo
                        If Not reSettingObjectValue.IsMatch(stat.CodeText) Then Exit Select
                        Return String.Empty
                    End If

                    Dim arg2 As VBArgument = stat.Arguments(0)
                    Dim deepArg As VBArgument = Nothing
                    If arg2.GetRightmostOperand(deepArg).Symbol IsNot Me Then Exit Select
                    ' An LSet or RSet target is always a String. The scan ends at once.
                    Return "String"

                Case "for" ' gestisce anche il "for each"
                    If argsCount < 3 OrElse stat.Arguments(0).Symbol IsNot Me Then Exit Select

                    ' gestisce correttamente gli assegnamenti multipli
                    pendingSymbols.Push(Me)
                    typeName = PromoteTypeName(typeName, stat.Arguments(1).GetTypeName(prjItem, pendingSymbols), True, Nothing)
                    typeName = PromoteTypeName(typeName, stat.Arguments(2).GetTypeName(prjItem, pendingSymbols), True, Nothing)
                    If stat.Arguments.Count = 4 Then
                        typeName = PromoteTypeName(typeName, stat.Arguments(3).GetTypeName(prjItem, pendingSymbols), True, Nothing)
                    End If
                    pendingSymbols.Pop()

                Case "error"
                    If argsCount < 1 OrElse stat.Arguments(0).Symbol IsNot Me Then Exit Select
                    typeName = PromoteTypeName(typeName, "Integer", False, Nothing)

                Case "name"
                    If argsCount < 2 OrElse stat.Arguments(0).Symbol IsNot Me AndAlso stat.Arguments(1).Symbol IsNot Me Then Exit Select
                    typeName = PromoteTypeName(typeName, "String", False, Nothing)

                Case "open"
                    If argsCount < 6 Then Exit Select
                    ' Argument 0 is promoted to String. Argument 4 is promoted to Short.
                    If stat.Arguments(0).Symbol Is Me Then
                        typeName = PromoteTypeName(typeName, "String", False, Nothing)
                    ElseIf stat.Arguments(4).Symbol IsNot Me Then
                        Exit Select
                    Else
                        typeName = PromoteTypeName(typeName, "Short", False, Nothing)
                    End If

                Case "close", "width"
                    If argsCount < 1 Then Exit Select
                    For Each arg As VBArgument In stat.Arguments
                        If arg.Symbol Is Me Then
                            typeName = PromoteTypeName(typeName, "Short", False, Nothing)
                        End If
                    Next

                Case "lock", "unlock"
                    For k1 As Integer = 0 To argsCount - 1
                        If stat.Arguments(k1).Symbol Is Me Then
                            ' Argument 0 is promoted to Short. Every later argument is promoted to
                            ' Integer.
                            Dim newTypeName As String = If(k1 = 0, "Short", "Integer")
                            typeName = PromoteTypeName(typeName, newTypeName, False, Nothing)
                        End If
                    Next

                Case "input"
                    If argsCount < 1 OrElse stat.Arguments(0).Symbol IsNot Me Then Exit Select
                    typeName = PromoteTypeName(typeName, "Short", False, Nothing)

                Case "line input"
                    If argsCount >= 1 AndAlso stat.Arguments(0).Symbol Is Me Then
                        typeName = PromoteTypeName(typeName, "Short", False, Nothing)
                    ElseIf argsCount < 2 OrElse stat.Arguments(1).Symbol IsNot Me Then
                        Exit Select
                    Else
                        typeName = PromoteTypeName(typeName, "String", False, Nothing)
                    End If

                Case "get", "put"
                    If argsCount >= 1 AndAlso stat.Arguments(0).Symbol Is Me Then
                        typeName = PromoteTypeName(typeName, "Short", False, Nothing)
                    ElseIf argsCount < 3 OrElse stat.Arguments(2).Symbol IsNot Me Then
                        Exit Select
                    Else
                        typeName = PromoteTypeName(typeName, "Integer", False, Nothing)
                    End If

                Case Else
                    ' Any other statement turns a scalar or Variant into Object when Me is used
                    ' like an object.
                    If reIsObject.IsMatch(stat.CodeText) _
                        AndAlso typeName.IsAnyOf("Variant", "Byte", "Boolean", "Integer", "Long", "Single", "Double", _
                                                      "String", "Date", "Currency") _
                    Then
                        typeName = "Object"
                    End If

            End Select

            ' se il tipo non può essere dedotto, interrompe l'esecuzione
            If typeName = String.Empty Then
                Return typeName
            End If
        Next

        Return typeName
    End Function

    ' restituisce un nuovo tipo se il simbolo è variant o object
    Private Function EvalInferredTypeName(ByVal prjItem As VBProjectItem, ByVal typeName As String, ByVal pendingSymbols As Stack(Of VBSymbol)) As String
        Return EvalInferredTypeName(prjItem, typeName, pendingSymbols, False)
    End Function

    ' restituisce un nuovo tipo se il simbolo è variant o object
    ' se il parametro mustBeScalar è True, non aggiunge le parentesi degli array
    Friend Function EvalInferredTypeName(ByVal prjItem As VBProjectItem, ByVal typeName As String, ByVal pendingSymbols As Stack(Of VBSymbol), ByVal mustBeScalar As Boolean) As String
        ' When the caller supplies a type, arrays and optional parameters keep it unchanged.
        If typeName IsNot Nothing Then
            ' gli array mantengono il tipo passato
            If IsArray() Then Return typeName

            ' esce se il simbolo è un parametro opzionale
            If Kind = SymbolKind.Parameter AndAlso IsOptionalParameter() Then Return typeName
        End If

        ' se è stato già risolto una volta, restituisce quel tipo di nuovo
        Dim returnName As String = Nothing
        If prjItem.InferredTypes.TryGetValue(Me, returnName) Then
            Return returnName
        End If

        '' se il tipo non è stato passato, usa quello del simbolo
        If typeName Is Nothing Then
            ' Called only to make sure TypeSymbol is filled before GetNetTypeName reads it.
            EvalAssumedTypeSymbol(prjItem)
            typeName = GetNetTypeName(Nothing)
            ' in alcuni casi può tornare [Variant]
            If typeName.IsAnyOf("[Variant]") Then typeName = "Variant"
            ' borderline case con array unbounded
            If IsArray() AndAlso Not mustBeScalar Then
                If Not typeName.EndsWithChar(")"c) Then
                    ' An unbounded array gets its rank as commas. Rank 2 gives "Variant(,)", which
                    ' then becomes "Object(,)". Rank 0 or 1 gives "()", since Math.Max keeps the
                    ' comma count at 0 or more.
                    typeName += "(" + StrDup(Math.Max(ArrayRank - 1, 0), ",") + ")"
                End If
                ' per gli array la variant viene promossa a object
                typeName = Regex.Replace(typeName, "^Variant\(", "Object(")
            End If
        End If

        '' se il tipo non è generico, lo restituisce invariato
        If Not typeName.IsAnyOf("Variant", "Object", "System.Object") Then Return typeName

        If IsFunctionOrProperty() Then
            '' per function e property usa la variabile di ritorno
            Dim returnSymbol As VBSymbol = GetReturnSymbol()
            If returnSymbol IsNot Nothing Then typeName = returnSymbol.EvalInferredTypeName(prjItem, typeName, pendingSymbols)
            Return typeName

        ElseIf Kind = SymbolKind.Parameter AndAlso Parent.IsKindOf(SymbolKind.PropertyLet, SymbolKind.PropertySet) AndAlso Parent.LastParameter Is Me Then
            '' i parametri che vengono assegnati nelle PropertyLet/Set ottengono il tipo di ritorno della PropertyGet
            Return prjItem.Properties(Parent.Name).Symbol.EvalInferredTypeName(prjItem, typeName, pendingSymbols)
        End If

        '' analizza il tipo soltanto nel caso di variabili e parametri
        If Not IsVariableOrParameter() Then Return typeName

        '' per i simboli senza simboli referenti restituisce il tipo dichiarato
        If _referencingSymbols Is Nothing OrElse _referencingSymbols.Count = 0 Then Return typeName

        '' il pragma infertype determina se dedurre il tipo
        Dim typLevel As ThreeValueMode = GetEnumPragma("infertype", ThreeValueMode.No)
        If typLevel = ThreeValueMode.No Then Return typeName
        If typLevel = ThreeValueMode.Auto AndAlso Not TestModifiers(SymbolModifiers.MissingAs) _
            AndAlso Not TestModifiers(SymbolModifiers.ImplicitlyDeclared) _
        Then Return typeName

        '' per i parametri il secondo argomento del pragma deve essere True
        If Kind = SymbolKind.Parameter AndAlso Not CBool(Pragmas.Search("infertype").Arguments(1)) Then
            Return typeName
        End If

        '' non deduce il tipo dei membri pubblici di classi pubbliche di una DLL,
        '' perché possono essere usati dall'esterno
        If Kind = SymbolKind.ClassVar AndAlso IsPublic() AndAlso Parent.Kind = SymbolKind.Class AndAlso Parent.IsPublic Then
            Dim prj As VBProject = TryCast(GetProjectSymbol.Value, VBProject)
            If prj IsNot Nothing AndAlso prj.RenderAsDll Then Return typeName
        End If

        ' non esegue un loop infinito
        If pendingSymbols Is Nothing Then
            pendingSymbols = New Stack(Of VBSymbol)
        ElseIf pendingSymbols.Contains(Me) Then
            Return typeName
        End If

        ' Inference starts from Variant and folds over every referencing method. It stops at the
        ' first one that cannot be inferred.
        typeName = "Variant"
        For Each symb In _referencingSymbols
            typeName = EvalInferredTypeName(symb, typeName, pendingSymbols)
            '' il tipo non può essere dedotto
            If typeName = String.Empty Then Exit For
        Next

        ' il tipo viene memorizzato solo alla fine del ciclo ricorsivo
        If pendingSymbols.Count = 0 OrElse Not typeName.IsAnyOf("Variant", "Object") Then
            If typeName.IsAnyOf("Variant", String.Empty) Then typeName = "Object"
            prjItem.InferredTypes.Add(Me, typeName)
        End If

        '' converte il tipo VB6 in tipo .Net
        If Not ParseHelpers.IsScalarVB6Type(typeName) AndAlso Not typeName.IsAnyOf("Short", "Decimal") Then
            typeName = TranslateHelpers.ConvertTypeNameToNetTypeName(typeName)
        End If

        '' remove System. from type names
        If Regex.IsMatch(typeName, "^System\.(Boolean|Byte|Integer|Long|Single|Double|Decimal|String|Date|Object)$", RegexOptions.IgnoreCase) Then
            typeName = typeName.Substring(7)
        End If

        Return typeName
    End Function

    '' localizza e restituisce il tipo simbolo del simbolo corrente
    Public Function EvalTypeSymbol(ByVal prjItem As VBProjectItem) As VBSymbol
        ' TypeSymbol is resolved once and cached. When no match is found it falls back to Object.
        If TypeSymbol Is Nothing AndAlso HasType() Then
            '' se TypeName non è definito lo costruisce da NetType
            If TypeName.Length = 0 AndAlso NetType IsNot Nothing Then
                ' This writes TypeName, which also clears the cached AssumedType.
                TypeName = TranslateNetType(NetType, prjItem)
            End If

            If TypeName.Length = 0 Then
                ' Break if symbol has no TypeName assigned
                If VBLibrary.VB6SpecialMethods.ConditionalBreak(1) Then Stop
            End If

            '' se non trova il tipo presume quello dell'oggetto
            TypeSymbol = prjItem.FindTypeSymbol(TypeName, Nothing)
            If TypeSymbol Is Nothing Then
                If VBLibrary.VB6SpecialMethods.ConditionalBreak(0) Then Stop
                TypeSymbol = prjItem.FindTypeSymbol("Object", Nothing)
            End If
        End If
        Return TypeSymbol
    End Function

    ' true se il nome del simbolo è contenuto tra i caratteri delimitatori di word
    Private Function FoundInText(ByVal text As String) As Boolean
        Return Regex.IsMatch(text, "\b" & Me.Name & "\b", RegexOptions.IgnoreCase)
    End Function

    Public Function GetAliasName() As String
        Dim methodList As String = Nothing
        Return GetAliasName(methodList)
    End Function

    Public Function GetAliasName(ByRef methodList As String) As String
        If Not IsDeclare() Then Return Nothing

        ' il value è nel formato "libName#aliasName"
        Dim parts() As String = Me.Value.ToString.Split(New Char() {"#"c}, 2)
        Dim libName As String = parts(0)
        Dim aliasName As String = parts(1)
        Return GetDeclareAlias(libName, aliasName, methodList, Nothing)
    End Function

    Public Function GetArrayRankPragma() As Integer
        Return GetArrayRankPragma(-1)
    End Function

    ' Legge il pragma "arrayRank", e se assente restituisce il valore passato nel parametro defValue
    Public Function GetArrayRankPragma(ByVal defValue As Integer) As Integer
        Dim pr As VBPragma = Pragmas.Search("arrayrank")
        If pr IsNot Nothing Then
            Return CInt(pr.Arguments(0))
        Else
            If defValue < 0 Then defValue = Me.ArrayRank
            Return defValue
        End If
    End Function

    Public Function GetBooleanPragma(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Dim pr As VBPragma = Me.SearchPragma(name)
        If pr IsNot Nothing Then defaultValue = pr.GetBooleanArgument(0)
        Return defaultValue
    End Function

    Public Function GetChangePropertyPragmas() As List(Of VBPragma)
        Dim list As New List(Of VBPragma)

        For Each pragma As VBPragma In Me.Pragmas
            If pragma.Name.IsAnyOf("changeproperty") Then list.Add(pragma)
        Next

        Return list
    End Function

    Public Function GetChangeVariantToVB6VariantPragma() As VBPragma
        Return Me.SearchPragma("changetype", "Variant", "VB6Variant")
    End Function

    ' cerca un child symbol di tipo evento con il nome indicato nel parametro;
    ' se il simbolo omonimo non è un evento, cerca tra tutti i figli
    Public Function GetChildEventSymbol(ByVal eventName As String) As VBSymbol
        ' When the first symbol with this name is not an event, all children are searched for an
        ' event of that name. Nothing found returns at once.
        Dim res As VBSymbol = Me.Symbols(eventName)

        If res Is Nothing OrElse res.Kind = SymbolKind.Event Then Return res

        For Each symb As VBSymbol In Me.Symbols
            If symb.Name.IsAnyOf(eventName) AndAlso symb.Kind = SymbolKind.Event Then
                Return symb
            End If
        Next

        Return Nothing
    End Function

    Public Function GetDefaultSymbol() As VBSymbol
        Return GetDefaultSymbol(Nothing)
    End Function

    Public Function GetDefaultSymbol(ByVal prjItem As VBProjectItem) As VBSymbol
        Return GetDefaultSymbol(prjItem, False)
    End Function

    ' Cerca il child symbol di default; se emptyName è True cerca quello con nome vuoto,
    ' altrimenti quello con nome non vuoto. prjItem può essere Nothing.
    Public Function GetDefaultSymbol(ByVal prjItem As VBProjectItem, ByVal emptyName As Boolean) As VBSymbol
        Dim symbol As VBSymbol = Me

        ' se il simbolo ha un tipo, cerca il default member nel tipo
        If symbol.IsKindOf(SymbolKind.Function, SymbolKind.Property, SymbolKind.TypeItem, _
             SymbolKind.ClassVar, SymbolKind.LocalVar, SymbolKind.Parameter, SymbolKind.Component) Then
            symbol = If(prjItem Is Nothing, symbol.TypeSymbol, symbol.EvalAssumedTypeSymbol(prjItem))
            If symbol Is Nothing Then Return Nothing
        End If

        ' cerca un child symbol marcato come default member
        For Each symb As VBSymbol In symbol.Symbols
            ' This parses as (Name.Length = 0) = emptyName. With emptyName True it picks the
            ' unnamed default-property twin made in CreateChildSymbols; otherwise it picks the
            ' named one.
            If symb.IsDefaultMember AndAlso symb.Name.Length = 0 = emptyName Then Return symb
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Localizza il valore Nothing, empty o 0 corretto da assegnare al simbolo
    ''' </summary>
    ''' <param name="declarationText">
    ''' Visual Basic declarationText in un oggetto DIM o ReDim
    ''' </param>
    ''' <param name="onlyIfObject">
    ''' Se TRUE, restituisce una stringa vuota per oggetti diversi da string e object
    ''' </param>
    ''' <returns>
    ''' Il valore corretto da assegnare al simbolo, oppure stringa vuota
    ''' </returns>
    Public Function GetDefaultValue(ByVal declarationText As String, ByVal onlyIfObject As Boolean) As String
        ' A VB6 TypeName sets a first default. The .NET name, or an explicit "As X" found in
        ' declarationText, overrides it when it matches. Arrays, and declarations ending in ')',
        ' always get "Nothing".
        Dim retval As String = "Nothing"

        '' i valori di default dipendono dal tipo dichiarato
        If Not IsArray() AndAlso Not declarationText.EndsWithChar(")"c) Then
            Select Case TypeName.ToLower()
                Case "integer", "long", "single", "double", "byte", "currency"
                    retval = "0"
                Case "boolean"
                    retval = "False"
                Case "date"
                    retval = "EmptyDate6"
                Case "string"
                    retval = """"""
                Case "variant"
                    If IsOptionalParameter() Then
                        retval = "MissingValue6"
                    End If
                Case Else
                    If IsEnumValue() Then retval = "0"
            End Select

            '' tipi .NET
            Dim netTypeName As String = GetNetTypeName(Nothing)
            Dim asMatch As Match = Regex.Match(declarationText, "\bAs\s+(?<type>Byte|Boolean|Short|Integer|Long|Single|Double|Decimal|Date|String|Object)\b", RegexOptions.IgnoreCase)
            If asMatch.Success Then
                netTypeName = asMatch.Groups("type").Value
            End If
            Select Case netTypeName.ToLower
                Case "byte", "short", "integer", "long", "single", "double", "decimal"
                    retval = "0"
                Case "boolean"
                    retval = "False"
                Case "date"
                    retval = "EmptyDate6"
                Case "string", "autostringbuilder"
                    retval = """"""
                Case "object"
                    retval = "Nothing"
            End Select

            ' With onlyIfObject set, anything that is not String, Object or AutoStringBuilder
            ' gives an empty string.
            If onlyIfObject AndAlso Not netTypeName.IsAnyOf("String", "Object", "AutoStringBuilder") Then
                retval = String.Empty
            End If
        End If

        Return retval
    End Function

    '' restituisce un elenco di simboli locali che possono necessitare di
    '' cleanup su istruzione End
    Public Function GetDisposableChildren() As VBSymbol()
        '' determina il prjItem del symbol corrente
        Dim prjItem As VBProjectItem = Nothing
        If IsProjectItem() Then
            prjItem = GetProjectItem()
        ElseIf Parent.IsProjectItem() Then
            prjItem = Parent.GetProjectItem()
        End If

        Dim result As New List(Of VBSymbol)

        '' determina una collection di simboli locali che possono necessitare il cleanup
        '' su istruzione End, in base al pragma autodispose
        For Each symb As VBSymbol In Symbols
            If symb.IsKindOf(SymbolKind.ClassVar, SymbolKind.LocalVar, SymbolKind.TypeItem) AndAlso Not symb.TestModifiers(SymbolModifiers.ReturnVariable) Then
                ' se symb.TypeSymbol è Nothing localizza e memorizza symb.TypeSymbol
                If symb.TypeSymbol Is Nothing AndAlso prjItem IsNot Nothing Then symb.EvalTypeSymbol(prjItem)

                ' il simbolo "Me" può essere disposable, ma non va mai disposed
                If symb.TypeSymbol IsNot Nothing AndAlso symb.TypeSymbol.IsDisposable AndAlso symb.Name <> "Me" AndAlso Not symb.TestModifiers(SymbolModifiers.Static) AndAlso Not symb.TestModifiers(SymbolModifiers.ReturnVariable) Then
                    ' esclude il simbolo che rappresenta il contenitore stesso
                    If symb.Kind = SymbolKind.ClassVar AndAlso symb.Name.IsAnyOf("UserControl", "UserDocument", _
                        "PropertyPage") AndAlso symb.Name = Me.Kind.ToString Then
                        Continue For
                    End If

                    Dim preValue As ThreeValueMode = symb.GetEnumPragma(Of ThreeValueMode)("autodispose", ThreeValueMode.No)

                    If preValue = ThreeValueMode.Force Then result.Add(symb)
                End If
            End If
        Next

        Return result.ToArray()
    End Function

    ' restituisce il nome del simbolo figlio di tipo EnumItem corrispondente al valore indicato
    Public Function GetEnumItemName(ByVal value As Integer) As String
        ' Implicit enum values continue from the previous value plus one, as in VB6. For example,
        ' A, B = 5, C gives 0, 5, 6. A Value that is Nothing or an empty string counts as
        ' implicit.
        Dim currValue As Integer = 0
        For Each symb As VBSymbol In Me.Symbols
            Dim newValue As Integer = currValue
            If symb.Value IsNot Nothing AndAlso symb.Value.ToString.Length > 0 Then newValue = CInt(symb.Value)
            If newValue = value Then Return symb.Name
            currValue = newValue + 1
        Next

        Return Nothing
    End Function

    Public Function GetEnumPragma(Of T)(ByVal name As String, ByVal defaultValue As T) As T
        Dim pr As VBPragma = Me.SearchPragma(name)
        If pr IsNot Nothing Then defaultValue = ParseEnum(Of T)(pr.Arguments(0))
        Return defaultValue
    End Function

    Public Function GetFixParamArrayPragma() As Integer
        Dim pr As VBPragma = Pragmas.Search("fixparamarray")
        If pr IsNot Nothing Then
            Return CInt(pr.Arguments(0))
        Else
            Return 0
        End If
    End Function

    Public Function GetIntegerPragma(ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim pr As VBPragma = Me.SearchPragma(name)
        If pr IsNot Nothing Then defaultValue = CInt(pr.Arguments(0))
        Return defaultValue
    End Function

    '' converte Name nel valore corrispondente al simbolo letterale
    Public Function GetLiteralValue() As Object
        If Me.Kind <> SymbolKind.Literal AndAlso VBLibrary.VB6SpecialMethods.ConditionalBreak(1) Then Stop

        Dim symb As String = Me.Name

        '' cerca caratteri delimitatori speciali
        If symb.Length = 0 Then Return symb
        Dim delimFirst As Char = symb.Chars(0)
        Dim delimLast As Char = symb.Chars(symb.Length - 1)

        '' gestisce le stringhe delimitate da virgolette
        If delimFirst = """"c AndAlso delimLast = """"c Then
            ' Quoted strings and #-delimited dates are handled before the type character is
            ' stripped. '#' is both the date delimiter and the Double suffix, so this order
            ' matters.
            Return symb.Substring(1, symb.Length - 2)
        End If

        '' gestisce le costanti di tipo data delimitate da #
        If delimFirst = "#"c AndAlso delimLast = "#"c Then
            Return VB6Methods.CDate6(symb.Substring(1, symb.Length - 2))
        End If

        '' gestisce le keyword True e False
        If symb.IsAnyOf("True", "False") Then
            Return CBool(symb)
        End If

        '' gestisce le keyword VB6 senza reale equivalente .NET
        If symb.IsAnyOf("vbNullString") Then
            Return String.Empty
        End If

        ' gestisce Nothing, Empty, Null
        If symb.IsAnyOf("Nothing", "Empty", "Null") Then
            Return Nothing
        End If

        '' gestisce le costanti numeriche
        '' esclude eventuale carattere type finale
        If "%&!#@".IndexOf(delimLast) >= 0 Then
            symb = symb.Substring(0, symb.Length - 1)
        End If

        ' gestisce i numeri octal o hexa, convertendoli in Short o Integer
        If Regex.IsMatch(symb, "^[-+]?(&O[0-7]+|&H[0-9A-F]+)$", RegexOptions.IgnoreCase) Then
            Dim res32 As Integer = CInt(Val(symb))
            Select Case delimLast
                Case "&"c
                    Return res32

                Case Else
                    ' i valori fuori dal range Short restano Integer
                    If res32 < Short.MinValue OrElse res32 > Short.MaxValue Then
                        Return res32
                    End If

                    ' i numeri con molte cifre sono Integer
                    If Regex.IsMatch(symb, "&O[0-7]{6}|&H[0-9A-F]{5}", RegexOptions.IgnoreCase) Then
                        Return res32
                    End If

                    ' converte tutto il resto in Short
                    Return CShort(res32)
            End Select
        End If

        Dim i16 As Short
        Dim i32 As Integer
        Dim sng As Single
        Dim dbl As Double
        ' Decimal numbers use the postfix "@" (CurrencyTypeChar)
        Dim dec As Decimal

        If delimLast = "%"c AndAlso Short.TryParse(symb, i16) Then
            Return i16
        End If

        If delimLast = "&"c AndAlso Integer.TryParse(symb, i32) Then
            Return i32
        End If

        If delimLast = "!"c AndAlso Single.TryParse(symb, sng) Then
            Return sng
        End If

        If delimLast = "#"c AndAlso Double.TryParse(symb, dbl) Then
            Return dbl
        End If

        If delimLast = "@"c AndAlso Decimal.TryParse(symb, dec) Then
            Return dec
        End If

        ' Unsuffixed numbers try Short, then Integer, then Double. "100" gives Short, "40000"
        ' gives Integer, and "3000000000" or "1.5" gives Double.
        If Short.TryParse(symb, i16) Then
            Return i16
        End If

        If Integer.TryParse(symb, i32) Then
            Return i32
        End If

        If Double.TryParse(symb, dbl) Then
            Return dbl
        End If

        ' per il momento non ci sono altre eccezioni
        If VBLibrary.VB6SpecialMethods.ConditionalBreak(1) Then Stop
        Return Nothing
    End Function

    ''' <summary>
    ''' Constants are included whether or not they are return variables.
    ''' </summary>
    Public Function GetLocalSymbols(ByVal implicitDeclared As Boolean) As VBSymbol()
        Dim result As New List(Of VBSymbol)
        For Each symb In Me.Symbols
            ' conta le costanti e le variabili locali che non sono variabili di ritorno
            If symb.Kind = SymbolKind.Const OrElse symb.Kind = SymbolKind.LocalVar AndAlso Not symb.TestModifiers(SymbolModifiers.ReturnVariable) Then
                If symb.TestModifiers(SymbolModifiers.ImplicitlyDeclared) = implicitDeclared Then
                    result.Add(symb)
                End If
            End If
        Next
        Return result.ToArray
    End Function

    '' in certi casi la lettura dei tipi dei membri puo sollevare eccezioni
    Private Function GetMemberType(ByVal ty As Type, ByVal fi As FieldInfo) As Type
        Try
            Return fi.FieldType
        Catch ex As Exception
            ' When reflection fails, the member is typed Object and a level 2 trace is written.
            Return Me.GetMemberTypeException(ex, ty, "field", fi)
        End Try
    End Function

    '' in certi casi la lettura dei tipi dei membri puo sollevare eccezioni
    Private Function GetMemberType(ByVal ty As Type, ByVal mi As MethodInfo) As Type
        Try
            Return mi.ReturnType
        Catch ex As Exception
            Return Me.GetMemberTypeException(ex, ty, "method", mi)
        End Try
    End Function

    '' in certi casi la lettura dei tipi delle proprietà può sollevare eccezioni
    Private Function GetMemberType(ByVal ty As Type, ByVal pi As PropertyInfo) As Type
        Try
            Return pi.PropertyType
        Catch ex As Exception
            Return Me.GetMemberTypeException(ex, ty, "property", pi)
        End Try
    End Function

    Private Function GetMemberTypeException(ByVal ex As Exception, ByVal ty As Type, ByVal memberType As String, ByVal mi As MemberInfo) As Type
        Dim msg As String = OutputCode.FormatCode("Erro ao analisar §0 §1.§2 no assembly §3 (§4)§n§tExceção: §5§n", memberType, ty.FullName, mi.Name, _
                                       GlobalAssemblyUnderExamination.FullName, GlobalAssemblyUnderExamination.Location, ex.Message)
        DebugHelpers.Trace(2, msg)
        Return Types.Object
    End Function

    '' restituisce il NetName del simbolo, controllando pragma e attributi
    Friend Function GetNetName(ByVal context As VBSymbol) As String
        '' per le istanze di default restituisce il nome del tipo
        If Kind = SymbolKind.ClassVar AndAlso TestModifiers(SymbolModifiers.DefaultInstance) AndAlso TypeSymbol IsNot Nothing Then
            ' A default instance is named after its type. DataEnvironment types take
            ' DataEnvironmentSuffix.
            Dim netName As String = TypeSymbol.NetName
            If TypeSymbol.Kind = SymbolKind.DataEnvironment Then
                netName = netName + DataEnvironmentSuffix
            End If
            Return netName
        End If

        '' controlla se esiste un pragma SetName
        Dim name1 As String = GetTextPragma("setname", Nothing)
        If name1 IsNot Nothing Then Return name1

        '' controlla se esiste un pragma NetName
        name1 = GetTextPragma("netname", Nothing)
        If name1 IsNot Nothing Then Return name1

        Dim attrType As VB6TranslateAttribute = Nothing

        '' controlla se il tipo .NET o il simbolo è dotato di VB6TranslateAttribute
        Dim ut As Type = TryCast(Me.Value, Type)
        If ut IsNot Nothing Then
            attrType = GetCustomAttribute(Of VB6TranslateAttribute)(ut)
        Else
            attrType = TryCast(Me.Value, VB6TranslateAttribute)
        End If

        '' il nome dichiarato dall'attributo ha la precedenza
        If attrType IsNot Nothing Then
            Dim memberName As String = attrType.MemberName

            '' se il supporto dei null è attivo ed il membro lo supporta,
            '' il nome termina con 6 e non inizia con VB.
            If attrType.SupportsNull AndAlso context IsNot Nothing AndAlso context.GetBooleanPragma("nullsupport", False) Then
                If Not memberName.EndsWithChar("6"c) Then
                    memberName += "6"
                End If
                If memberName.StartsWith("VB.", StringComparison.Ordinal) Then
                    memberName = memberName.Substring(3)
                End If
            End If
            Return memberName

        ElseIf Kind = SymbolKind.Event Then
            '' traduce il nome dell'evento se richiesto
            Dim eventName As String = TranslateEvent(Me.Name)
            If Me.Name <> eventName Then Return eventName
        End If

        '' gestisce i membri Initialize e Terminate
        If Parent IsNot Nothing AndAlso TypeOf Parent.Value Is VBProjectItem Then
            Dim prjItem As VBProjectItem = Parent.GetProjectItem
            Dim kindString As String = prjItem.Kind.ToString
            ' Initialize and Terminate handlers get a _VB6 suffix. MDIForm drops its "MDI" prefix,
            ' and PropertyPage or UserDocument map to UserControl. For example, MDIForm_Terminate
            ' becomes Form_Terminate_VB6.
            Dim match As System.Text.RegularExpressions.Match = Regex.Match(Name, "^" & kindString & "_(?<suffix>Initialize|Terminate)$", RegexOptions.IgnoreCase)
            If match.Success Then
                Dim newName As String = OutputCode.FormatCode("§0_§1_VB6", kindString, ProperCase(match.Groups("suffix").Value))
                If StartsWithAnyOf(newName, "MDIForm_") Then newName = newName.Substring(3)

                Return Regex.Replace(newName, "^(PropertyPage_|UserDocument_)", "UserControl_")
            End If

            '' rinomina i metodi che collidono con gli eventi del project item
            If IsCodeBlock() AndAlso prjItem.EventSymbols.ContainsKey(Name) Then
                ' Code blocks whose name matches an event of the project item get a _RENAMED
                ' suffix.
                Return Name & "_RENAMED"
            End If
        End If

        '' gestisce simboli con nomi che collidono con membri .Net
        If Name.IsAnyOf("Dispose", "Finalize") Then
            Return Name + "_VB6"

        ElseIf TestModifiers(SymbolModifiers.Enumerator) Then
            Return "GetEnumerator"

        ElseIf Name = "Controls" AndAlso Parent IsNot Nothing Then
            '' rinomina in Controls6 la collection Controls di form e controlli
            If Parent.IsKindOf(SymbolKind.Form, SymbolKind.UserControl, SymbolKind.UserDocument, SymbolKind.PropertyPage) OrElse _
                (Parent.Kind = SymbolKind.Class AndAlso Parent.FullName.IsAnyOf("VB.Form", "VB.MdiForm", "VB.UserControl", "VB.UserDocument", "VB.PropertyPage")) Then
                Return Name + "6"
            End If

        ElseIf Name = "Forms" AndAlso Parent IsNot Nothing AndAlso Parent.FullName = "VB.Global" Then
            Return Name + "6"

        ElseIf Name.IsAnyOf("Size") Then
            Dim symbContainer As VBSymbol = GetProjectItemSymbol()
            If symbContainer IsNot Nothing AndAlso symbContainer.Kind = SymbolKind.UserControl Then
                Return Name & "6"
            End If

        Else
            If Name.IsAnyOf("Value") AndAlso Kind = SymbolKind.Parameter AndAlso Parent IsNot Nothing AndAlso _
                Parent.IsKindOf(SymbolKind.Property, SymbolKind.PropertyGet, SymbolKind.PropertyLet, SymbolKind.PropertySet) Then

                ' A "Value" parameter is renamed unless it is the last parameter of a Property Let
                ' or Set. In that position it becomes the implicit Value of the .NET property
                ' setter.
                If Not Parent.IsKindOf(SymbolKind.PropertyLet, SymbolKind.PropertySet) OrElse Parent.LastParameter IsNot Me Then
                    Return "Value_RENAMED"
                End If
            End If

            ' se netName è già popolata restituisce il nome
            If _netName IsNot Nothing Then Return _netName
        End If

        '' aggira eventuali conflitti con i nomi riservati
        Dim netName2 As String = Name
        If VBSolution.RenameEngine IsNot Nothing Then netName2 = VBSolution.RenameEngine.RenameSymbol(Me, netName2)
        netName2 = SpecialRulesManager.GetSymbolNetName(Me, netName2)

        '' per componenti e classvar verifica se il membro esiste già nella classe Form o UserControl
        If Kind = SymbolKind.Component OrElse Kind = SymbolKind.ClassVar Then
            Dim prjItemSymbol As VBSymbol = GetProjectItemSymbol()
            If prjItemSymbol IsNot Nothing Then
                Dim prjItem2 As VBProjectItem = prjItemSymbol.GetProjectItem
                ' A component or class variable named like a Form or UserControl member gets
                ' _RENAMED. This returns before the reserved-word checks. Type.GetMember matches
                ' names case-sensitively.
                If (prjItem2.IsForm AndAlso Types.Form.GetMember(netName2).Length > 0) OrElse _
                    (prjItem2.RendersAsUserControl AndAlso Types.UserControl.GetMember(netName2).Length > 0) _
                Then
                    netName2 = netName2 & "_RENAMED"
                    Return netName2
                End If
            End If

            If Kind = SymbolKind.Component Then
                If netName2.IsAnyOf("New") Then
                    netName2 = netName2 & "_RENAMED"
                    Return netName2

                Else
                    ' Control arrays are not renamed for clashes with type names.
                    Dim renameAsTypeName As Boolean = Not Me.TestModifiers(SymbolModifiers.Array)
                    ' rinomina i componenti che collidono con parole riservate o nomi di tipo
                    netName2 = RenameIfTypeName(RenameIfReserved(netName2, renameAsTypeName), renameAsTypeName)
                    Return netName2
                End If
            End If
        End If

        '' per metodi e proprietà verifica se il tipo padre possiede un
        '' attributo VB6Object con TranslateMembers
        If IsMethodOrProperty() Then
            If netName2.IsAnyOf("Object") Then
                Return TranslateHelpers.RenameAsReserved(netName2, False)
            ElseIf Parent IsNot Nothing Then
                Dim parentType As Type = TryCast(Parent.Value, Type)
                ' Members of a project item take the attribute from that item's .NET base class.
                If parentType Is Nothing AndAlso Parent.IsProjectItem Then
                    parentType = TranslateHelpers.GetNetBaseClass(Parent.GetProjectItem.Kind)
                End If
                '' traduce i nomi dei membri, se richiesto
                Dim attrParent As VB6ObjectAttribute = Nothing
                If parentType IsNot Nothing AndAlso _
                    TryGetCustomAttribute(parentType, attrParent) AndAlso attrParent.TranslateMembers.Length > 0 _
                Then
                    Dim newName As String = ParseHelpers.FindNameInPairList(attrParent.TranslateMembers, netName2, False, Nothing)
                    If Not String.IsNullOrEmpty(newName) Then Return newName
                End If
            End If
        End If

        '' gestisce i nomi degli enumerati
        If Kind = SymbolKind.EnumItem Then
            Return TranslateHelpers.RenameEnum(netName2)
        Else
            '' gestisce tutti gli altri names clash
            netName2 = TranslateHelpers.RenameIfReserved(netName2, False)
            If IsVariableOrConstant() Then
                netName2 = TranslateHelpers.RenameIfTypeName(netName2, False)
            End If
            Return netName2
        End If

    End Function

    '' utilizza typeName o il TypeSymbol.NetName per determinare il TypeName del simbolo,
    '' tenendo conto dei pragma eventualmente aggiunti al simbolo
    Public Function GetNetTypeName(ByVal typName As String) As String
        ' Without a typName, the TypeSymbol's NetName is used. Without a TypeSymbol, the result is
        ' empty.
        If typName Is Nothing Then
            If TypeSymbol Is Nothing Then Return String.Empty
            typName = TypeSymbol.NetName
        End If

        Dim netTypeName As String = typName
        Dim pr As VBPragma = SearchPragma("settype")
        ' settype wins over changetype. changetype is matched against TypeName, not typName.
        If pr IsNot Nothing Then
            '' il pragma setType forza i simboli a un TypeName predefinito
            netTypeName = pr.Arguments(0)
        Else
            '' il pragma changetype sostituisce il tipo se il primo argomento corrisponde
            pr = Me.SearchPragma("changetype", TypeName)
            If pr IsNot Nothing Then netTypeName = pr.Arguments(1)
        End If

        Return netTypeName
    End Function

    '' true se l'opzione è attiva
    Public Function GetOption(ByVal optionName As String) As Boolean
        Dim pr As VBPragma = SearchPragma("setoption", optionName)
        If pr Is Nothing Then Return False
        Return CBool(pr.Arguments(1))
    End Function

    ' Restituisce -1 se nessun parametro ha nome paramName
    Public Function GetParameterIndex(ByVal paramName As String) As Integer
        For i As Integer = 0 To Me.ParametersCount - 1
            ' This relies on parameters being the first children in Symbols.
            If EqualStrings(Me.Symbols(i).Name, paramName) Then Return i
        Next

        Return -1
    End Function

    Public Function GetProjectItem() As VBProjectItem
        Return GetProjectItem(False)
    End Function

    ' Se useParent è True prende l'eventuale ProjectItem che contiene il simbolo.
    Public Function GetProjectItem(ByVal useParent As Boolean) As VBProjectItem
        ' With useParent False, Me.Value itself must be a VBProjectItem.
        Dim symbolCursor As VBSymbol = Me
        If useParent Then
            symbolCursor = GetProjectItemSymbol()
            If symbolCursor Is Nothing Then Return Nothing
        End If

        Return TryCast(symbolCursor.Value, VBProjectItem)
    End Function

    ''' <summary>
    ''' Restituisce il simbolo del project item che contiene il simbolo, oppure Nothing
    ''' </summary>
    Public Function GetProjectItemSymbol() As VBSymbol
        Dim symb As VBSymbol = Me
        While symb IsNot Nothing AndAlso Not symb.IsProjectItem()
            symb = symb.Parent
        End While
        Return symb
    End Function

    Public Function GetProjectSymbol() As VBSymbol
        Dim symb As VBSymbol = Me

        Do While symb IsNot Nothing
            If symb.Kind = SymbolKind.Project OrElse symb.Kind = SymbolKind.PrjReference Then
                Return symb
            End If

            ' vai al contesto successivo
            symb = symb.Parent
        Loop

        Return Nothing
    End Function

    Public Function GetPropertyData() As VBPropertyData
        Dim symbProperty As VBPropertyData = Nothing
        If Parent IsNot Nothing Then
            Dim prjItem As VBProjectItem = Parent.GetProjectItem
            If prjItem Is Nothing Then Return symbProperty

            '' la property di default senza nome usa il DefaultMemberName
            If Name = String.Empty AndAlso IsDefaultProperty() Then
                '' localizza la proprietà di default 
                prjItem.Properties.TryGetValue(prjItem.DefaultMemberName, symbProperty)
                Return symbProperty
            End If

            prjItem.Properties.TryGetValue(Name, symbProperty)
        End If
        Return symbProperty
    End Function

    ' restituisce il simbolo corrispondente al valore di ritorno della Function
    ' o della Property Get
    Public Function GetReturnSymbol() As VBSymbol
        ' The return variable is the child flagged ReturnVariable. A Property uses its
        ' PropertyGet's return variable when one is registered.
        If Me.IsKindOf(SymbolKind.Function, SymbolKind.PropertyGet) Then
            For Each param As VBSymbol In Me.Symbols
                If param.TestModifiers(SymbolModifiers.ReturnVariable) Then Return param
            Next
        ElseIf Kind = SymbolKind.Property Then
            ' cerca la PropertyGet, poi la variabile di return
            Dim prjItemSymbol As VBSymbol = Me.GetProjectItemSymbol
            If prjItemSymbol Is Nothing Then Return Nothing
            Dim prjItem As VBProjectItem = prjItemSymbol.GetProjectItem
            Dim propdata As VBPropertyData = Nothing
            If prjItem IsNot Nothing AndAlso prjItem.Properties.TryGetValue(Me.Name, propdata) AndAlso _
                propdata.GetSymbol IsNot Nothing _
            Then
                Return propdata.GetSymbol.GetReturnSymbol
            Else
                For Each symb As VBSymbol In Me.Symbols
                    If symb.TestModifiers(SymbolModifiers.ReturnVariable) Then Return symb
                Next
            End If
        End If

        Return Nothing
    End Function

    Public Function GetTagValue(ByVal tagName As String, ByVal defaultTagValue As String) As String
        Dim pr As VBPragma = SearchPragma("settag", tagName)
        If pr IsNot Nothing Then defaultTagValue = pr.Arguments(1)
        Return defaultTagValue
    End Function

    ''' <summary>
    ''' Legge i parametri aggiuntivi impostati come tag, restituendo un array di stringhe contenente
    ''' il valore del parametro, o il valore default se il parametro è vuoto
    ''' </summary>
    Public Function GetTagValues(ByVal tagName As String, ByVal ParamArray defaultValues() As String) As String()
        ' cerca sugli argomenti del pragma
        Dim pr As VBPragma = SearchPragma("settag", tagName)
        If pr Is Nothing Then Return Nothing

        Dim res As New List(Of String)

        ' la lista comincia alla seconda posizione
        For i As Integer = 1 To pr.Arguments.Length - 1
            Dim pValue As String = pr.Arguments(i)
            ' usa il valore di default se il parametro è vuoto
            If String.IsNullOrEmpty(pValue) Then
                ' se il parametro non ha valore default, interrompe
                If i - 1 >= defaultValues.Length Then Exit For
                pValue = defaultValues(i - 1)
            End If
            res.Add(pValue)
        Next

        Return res.ToArray()
    End Function

    Public Function GetTextPragma(ByVal name As String, ByVal defaultValue As String) As String
        Dim pr As VBPragma = SearchPragma(name)
        If pr IsNot Nothing Then defaultValue = pr.Arguments(0)
        Return defaultValue
    End Function

    Public Function GetTypeFullName(ByVal prj As VBProject) As String
        Dim fullName As String = Me.FullName

        ' add project name if necessary
        If Not Me.IsInProject(prj) Then
            ' A type from another project is prefixed with that project's name unless it already
            ' starts with it.
            Dim projectName As String = GetProjectSymbol.Name & "."
            ' provide for the matching namespace
            If Not fullName.StartsWith(projectName, StringComparison.Ordinal) Then
                fullName = projectName & fullName
            End If
        End If

        Return fullName
    End Function

    Public Function HasAsAnyParameters() As Boolean
        For Each arg As VBSymbol In Me.Parameters
            If EqualStrings(arg.TypeName, "Any") Then Return True
        Next

        Return False
    End Function

    Public Function HasNonzeroLBounds() As Boolean
        Dim indices As VBArgument() = ArrayIndices()
        If indices IsNot Nothing Then
            For i As Integer = 0 To indices.Length - 1 Step 2
                ' Even positions hold lower bounds. Any lower bound that is not the literal "0"
                ' counts, including expressions that evaluate to zero.
                If indices(i).Symbol.Kind <> SymbolKind.Literal OrElse indices(i).Symbol.Name <> "0" Then Return True
            Next
        End If

        Return False
    End Function

    Public Function HasType() As Boolean
        Return Me.IsKindOf(SymbolKind.Function, SymbolKind.Property, SymbolKind.EnumItem, _
                           SymbolKind.TypeItem, SymbolKind.ClassVar, SymbolKind.LocalVar, _
                           SymbolKind.Parameter, SymbolKind.Const, SymbolKind.Literal, _
                           SymbolKind.Component, SymbolKind.PropertyGet)
    End Function

    Public Function IsArray() As Boolean
        Return TestModifiers(SymbolModifiers.Array)
    End Function

    ' restituisce True se l'array richiede l'inizializzazione dei suoi elementi
    ' (UDT, stringhe a lunghezza fissa o oggetti As New)
    Public Function IsArrayRequiringInitialization(ByVal prjItem As VBProjectItem, ByVal includeUninitializeArrays As Boolean) As Boolean
        ' esce se non è un array
        If Not IsArray() OrElse TestModifiers(SymbolModifiers.UseVB6Array) Then Return False

        ' solitamente il chiamante esclude gli array non inizializzati
        If Not includeUninitializeArrays AndAlso IsUnitializedArray() Then Return False

        Return IsUDTRequiringInitialization(prjItem, True) OrElse IsFixedString() OrElse IsAutoInstancing()
    End Function

    ' il simbolo è un array inizializzato a lunghezza 0 o non inizializzato
    Public Function IsArrayWithUnknownRank() As Boolean
        ' A Value still at its initial String.Empty does not count as an unknown rank.
        Return IsArray() AndAlso (Me.Value Is Nothing OrElse TypeOf Me.Value Is Array AndAlso CType(Me.Value, Array).Length = 0)
    End Function

    ''' <summary>
    ''' determina che il simbolo corrente sia in grado di ricevere un assegnamento del tipo Me = symb
    ''' </summary>
    Public Function IsAssignableFrom(ByVal symb As VBSymbol, ByVal argKind As ArgumentKind) As Boolean
        ' i simboli con lo stesso TypeSymbol sono compatibili
        If TypeSymbol Is symb.TypeSymbol Then
            Return True
        End If

        If argKind = ArgumentKind.Object Then Return False

        ' se uno dei simboli è un array, ammette solo l'assegnamento tra array di Byte e String
        If IsArray() OrElse symb.IsArray() Then
            ' VB6 allows assignment between a Byte array and a String, in either direction.
            Return IsArray() AndAlso Me.TypeName = "Byte" AndAlso Not symb.IsArray() AndAlso symb.TypeName = "String" _
                OrElse symb.IsArray() AndAlso symb.TypeName = "Byte" AndAlso Not IsArray() AndAlso TypeName = "String"
        End If

        ' i simboli scalari o variant sono compatibili. Caso TextBox.Text = SingleValue
        Return (IsScalar() OrElse IsVariant()) AndAlso (symb.IsScalar() OrElse symb.IsVariant())
    End Function

    ' restituisce True se il parametro viene assegnato nel metodo
    Public Function IsAssigned() As Boolean
        If Not _isAssigned.HasValue Then
            _isAssigned = IsAssigned(Nothing)
        End If
        ' The result is computed once and cached. Later changes to statements or references are
        ' not reflected.
        Return _isAssigned.Value
    End Function

    Private Function IsAssigned(ByVal pendingSymbols As Stack(Of VBSymbol)) As Boolean
        If Me.Kind <> SymbolKind.Parameter Then
            Return False
        End If

        '' se ha riferimenti il parametro è assegnato
        If _referencedSymbols IsNot Nothing AndAlso _referencedSymbols.Count > 0 Then Return True

        Dim methSymbol As VBSymbol = Me.Parent
        ' When the owning method or context is unknown, the parameter is assumed assigned.
        If methSymbol Is Nothing Then
            Return True
        ElseIf methSymbol.Parent IsNot Nothing AndAlso _
            methSymbol.Parent.TestModifiers(SymbolModifiers.MissingAs) Then
            Return True
        ElseIf methSymbol.IsDeclare Then
            '' gestisce il caso delle declare method
            Return Not TestModifiers(SymbolModifiers.ByVal) OrElse TypeName = "String"
        ElseIf methSymbol.IsExternal Then
            '' gestisce i metodi di Type Library
            Return IsByrefParameter()
        ElseIf methSymbol.Kind = SymbolKind.Event Then
            '' gestisce gli eventi, in cui tutti i parametri sono effettivamente assegnati
            Return True
        End If

        '' determina se il parametro è assegnato dal metodo
        If methSymbol.Statement IsNot Nothing Then
            Dim prjItem As VBProjectItem = methSymbol.Statement.ProjectItem
            ' The scan runs from the statement after the declaration up to the first End Sub, End
            ' Function or End Property.
            For k As Integer = methSymbol.Statement.StatementIndex + 1 To prjItem.Statements.Count - 1
                Dim stat As VBStatement = prjItem.Statements(k)

                ' esce non appena trova la fine della procedura
                If stat.Keyword.IsAnyOf("end sub", "end function", "end property") Then Exit For

                If IsAssigned(pendingSymbols, stat) Then Return True
            Next
        End If

        Return False
    End Function

    Friend Function IsAssigned(ByVal pendingSymbols As Stack(Of VBSymbol), ByVal stat As VBStatement) As Boolean
        Select Case stat.Keyword
            Case "let", "let§", "set"
                ' Only a two-argument Let or Set is parsed. Any other shape falls back to a
                ' whole-word text match, which counts as an assignment.
                If stat.HasArguments() AndAlso stat.Arguments.Count = 2 Then
                    '' se il simbolo non appare a sinistra del segno =, verifica se è passato per riferimento
                    If Not stat.Arguments(0).Symbol.IsSameSymbol(Me) AndAlso Not Me.IsAssignedWithMid(stat) Then
                        Dim arg As VBArgument = stat.Arguments(1)
                        Dim deepArg1 As VBArgument = Nothing
                        Dim argAssigned As VBArgument = arg.GetRightmostOperand(deepArg1)
                        If IsPassedToByrefParameter(pendingSymbols, argAssigned, Nothing) Then
                            Return True
                        End If
                    ElseIf Not Me.TestModifiers(SymbolModifiers.ParamArray) _
                        AndAlso stat.Arguments(0).Symbol.IsArray _
                        AndAlso stat.Arguments(0).Operands.Count <> 0 _
                    Then
                        '' l'assegnamento a un elemento dell'array non assegna il simbolo
                    Else
                        ' Me is the target, or an element of Me when Me is a ParamArray. Writing
                        ' to an element of an ordinary array does not assign the array.
                        Return True
                    End If
                ElseIf FoundInText(stat.CodeText) Then
                    Return True
                End If

            Case "redim", "redim preserve"
                '' le istruzioni ReDim assegnano l'array
                For Each arg As VBArgument In stat.Arguments
                    If arg.Operands(0).Symbol.IsSameSymbol(Me) Then Return True
                Next

            Case "erase"
                '' un comando erase assegna l'array
                For Each arg As VBArgument In stat.Arguments
                    If arg.Symbol.IsSameSymbol(Me) Then Return True
                Next

            Case "input", "line input"
                ' For Input and Line Input, only the second argument is the target.
                If stat.Arguments(1).Symbol.IsSameSymbol(Me) Then
                    Return True
                End If

            ' For Get, the target variable is the second operand of the first argument. The empty
            ' Then branch means "not assigned".
            Case "get"
                '' il simbolo è assegnato se è la variabile di destinazione
                If stat.Arguments(0).Operands.Count < 2 OrElse _
                    Not stat.Arguments(0).Operands(1).Symbol.IsSameSymbol(Me) _
                Then
                Else
                    Return True
                End If

            Case "call", "call§", "raiseevent"
                If stat.HasArguments AndAlso stat.Arguments.Count <> 0 Then
                    Dim caller As VBSymbol = Nothing
                    Dim calledArg As VBArgument = Nothing
                    Dim calledOperand As VBArgument = stat.Arguments(0).GetRightmostOperand(calledArg)
                    If calledArg IsNot Nothing Then caller = calledArg.Symbol
                    If IsPassedToByrefParameter(pendingSymbols, calledOperand, caller) Then
                        Return True
                    End If
                ElseIf FoundInText(stat.CodeText) Then
                    Return True
                End If

            Case Else
                If stat.HasArguments Then
                    For Each arg As VBArgument In stat.Arguments
                        If Me.IsPassedToByrefParameter(pendingSymbols, arg, Nothing) Then
                            Return True
                        End If
                    Next
                End If

        End Select

        Return False
    End Function

    '' restituisce True se il simbolo corrente è il primo argomento di una Mid(x, ...) a sinistra dell'assegnamento
    Private Function IsAssignedWithMid(ByVal stat As VBStatement) As Boolean
        Dim arg As VBArgument = stat.Arguments(0)
        ' Mid(x, …) = … writes into x.
        Return arg.Symbol.Kind = SymbolKind.Function AndAlso arg.Symbol.Name = "Mid" AndAlso _
            arg.Operands(0).Symbol.IsSameSymbol(Me)
    End Function

    Public Function IsAutoInstancing() As Boolean
        Return TestModifiers(SymbolModifiers.AsNew)
    End Function

    Public Function IsByrefParameter() As Boolean
        ' A parameter without an explicit ByVal is ByRef, the VB6 default.
        Return Kind = SymbolKind.Parameter AndAlso (TestModifiers(SymbolModifiers.ByRef) OrElse Not TestModifiers(SymbolModifiers.ByVal))
    End Function

    Public Function IsClass() As Boolean
        Return IsKindOf(SymbolKind.Enum, SymbolKind.Type, SymbolKind.Class, SymbolKind.Form, SymbolKind.UserControl, SymbolKind.DataEnvironment, SymbolKind.PrimitiveType)
    End Function

    ' restituisce True se il simbolo rappresenta un blocco di codice
    ' (procedura non Declare o proprietà)
    Public Function IsCodeBlock() As Boolean
        Select Case Kind
            Case SymbolKind.Sub, SymbolKind.Function
                Return Not IsDeclare()
            Case SymbolKind.PropertyGet, SymbolKind.PropertyLet, SymbolKind.PropertySet, SymbolKind.Property
                Return True
            Case Else
                Return False
        End Select
    End Function

    ' determina che il simbolo supporti enumerazioni tramite For Each
    Public Function IsCollection() As Boolean
        Dim nt As Type = Me.NetType
        If nt IsNot Nothing Then
            ' String implements IEnumerable, so it and arrays are excluded explicitly.
            Return nt IsNot Types.String AndAlso Not Me.NetType.IsArray AndAlso Types.IEnumerable.IsAssignableFrom(Me.NetType)
        End If

        '' se il tipo è un project item VB6 verifica che gestisca gli enumerator
        Return TypeSymbol IsNot Nothing AndAlso _
            (TypeSymbol.IsProjectItem AndAlso TypeSymbol.GetProjectItem.NewEnumMember.Length > 0) OrElse _
            TypeName.IsAnyOf("Collection", "VBA.Collection", "Dictionary", "Scripting.Dictionary")
    End Function

    Public Function IsComType() As Boolean
        Return Me.TestModifiers(SymbolModifiers.External) AndAlso Not Me.FullName.StartsWith("VB.", StringComparison.Ordinal) _
             AndAlso Not Me.FullName.StartsWith("VBA.", StringComparison.Ordinal)
    End Function

    Public Function IsControlArray() As Boolean
        Return Me.IsArray AndAlso Me.Kind = SymbolKind.Component
    End Function

    ' determina che il simbolo sia un data o MSRDC control
    Public Function IsDataControl() As Boolean
        Return Name.IsAnyOf("Data", "MSRDC") OrElse FullName.IsAnyOf("VB.Data", "MSRDC.MSRDC")
    End Function

    Public Function IsDeclare() As Boolean
        Return TestModifiers(SymbolModifiers.Declare)
    End Function

    ' restituisce True se il simbolo è il membro di default
    Public Function IsDefaultMember() As Boolean
        Return TestModifiers(SymbolModifiers.Default)
    End Function

    ' determina se il simbolo corrente è una default property, ossia se è il
    ' membro di default e ha almeno un parametro, il primo dei quali non opzionale
    Public Function IsDefaultProperty() As Boolean
        If (Kind = SymbolKind.Property) OrElse (Kind = SymbolKind.Function AndAlso Not IsExternal) Then
            If IsDefaultMember() AndAlso ParametersCount > 0 Then
                ' This relies on the first child being the first parameter.
                Return Not Symbols(0).IsOptionalParameter
            End If
        End If
        Return False
    End Function

    ' determina che il simbolo implementi IDisposable
    Public Function IsDisposable() As Boolean
        ' A positive result is cached by setting the Disposable modifier.
        If TestModifiers(SymbolModifiers.Disposable) Then Return True

        '' tenta di recuperare il tipo .NET
        If Me.Kind = SymbolKind.Class AndAlso IsExternal() Then
            Dim ty As Type = TryCast(Me.Value, Type)
            If ty IsNot Nothing Then
                If ty.FullName.IsAnyOf("ADODB.Connection", "ADODB.Recordset") Then
                    Me.SetModifiers(SymbolModifiers.Disposable)
                    Return True
                ElseIf ty IsNot Nothing AndAlso Types.IDisposable.IsAssignableFrom(ty) AndAlso Not ty.IsSubclassOf(Types.Component) Then
                    ' i tipi IDisposable che non sono component
                    Me.SetModifiers(SymbolModifiers.Disposable)
                    Return True
                End If
            End If
        End If

        If Kind = SymbolKind.Class AndAlso IsExternal Then
            ' Recordset and Connection *must* be disposed
            Select Case DirectCast(Value, Type).FullName
                Case "ADODB.Connection", "ADODB.Recordset"
                    SetModifiers(SymbolModifiers.Disposable)
                    Return True
            End Select
        End If

        '' gestisce il caso delle strutture Type che contengono membri disposable
        If (Me.Kind = SymbolKind.Type AndAlso Me.GetDisposableChildren.Length > 0) Then
            Me.SetModifiers(SymbolModifiers.Disposable)
            Return True
        End If

        Return False
    End Function


    ' determina che il simbolo rappresenti un valore dichiarato in un enum
    Public Function IsEnumValue() As Boolean
        If Kind = SymbolKind.EnumItem Then
            Return True
        ElseIf NetType IsNot Nothing Then
            Return NetType.IsEnum
        Else
            Return TypeSymbol IsNot Nothing AndAlso TypeSymbol.Kind = SymbolKind.Enum
        End If
    End Function

    Public Function IsExternal() As Boolean
        Return Me.TestModifiers(SymbolModifiers.External)
    End Function

    ' restituisce True se il simbolo corrisponde a una stringa a lunghezza fissa
    Public Function IsFixedString() As Boolean
        Return FixedStringSize.Length > 0 AndAlso Not TestModifiers(SymbolModifiers.UseSystemString)
    End Function

    Public Function IsFunction() As Boolean
        Return Kind = SymbolKind.Function
    End Function

    Public Function IsFunctionOrProperty() As Boolean
        Return Me.IsKindOf(SymbolKind.Function, SymbolKind.Property)
    End Function

    Public Function IsGdiFont() As Boolean
        Return IsGdiFont(False)
    End Function

    ' determina se il simbolo (o il suo tipo) è un font stdole
    Public Function IsGdiFont(ByVal isTypeSymbol As Boolean) As Boolean
        Dim symb As VBSymbol = If(isTypeSymbol, Me, Me.TypeSymbol)
        If symb Is Nothing Then Return False

        If symb.FullName.IsAnyOf("stdole.StdFont", "stdole.Font", "stdole.IFontDisp", "stdole.IFont") Then
            Return True
        ElseIf symb.TypeName.IsAnyOf("stdole.StdFont", "stdole.Font", "stdole.IFontDisp", "stdole.IFont") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsGlobalClass() As Boolean
        Return Me.TestModifiers(SymbolModifiers.GlobalClass)
    End Function

    ' determina se il simbolo è referenziato implicitamente
    Public Function IsImplicitlyReferenced() As Boolean
        Dim prjItem As VBProjectItem = Nothing
        Dim parentPrj As VBProject = Nothing
        If Me.Parent IsNot Nothing Then
            prjItem = Me.Parent.GetProjectItem()
            parentPrj = TryCast(Me.Parent.Value, VBProject)
        End If
        If IsKindOf(SymbolKind.Module, SymbolKind.UserControl) Then
            ' i moduli e le UserControl vengono sempre considerate referenziate
            Return True
        ElseIf Kind = SymbolKind.Form AndAlso Name.IsAnyOf(parentPrj.StartupObject, parentPrj.StartupMdiChild) Then
            Return True
        ElseIf Kind = SymbolKind.Class AndAlso IsGlobalClass() Then
            ' le classi con GlobalClass = TRUE sono sempre referenziate
            Return True
        ElseIf Kind = SymbolKind.Sub Then
            ' Main, i metodi Initialize/Terminate e gli eventi delle property sono sempre referenziati
            If EqualStrings(Name, "Main") OrElse Name.EndsWithAnyOf("_initialize", "_terminate") OrElse _
                Regex.IsMatch(Name, "^(Form|UserControl|Class)_(InitProperties|WriteProperties|ReadProperties)$", RegexOptions.IgnoreCase) _
            Then
                Return True
            End If
        End If

        ' Property accessors always count as referenced.
        If Me.IsKindOf(SymbolKind.PropertyGet, SymbolKind.PropertyLet, SymbolKind.PropertySet) Then
            Return True
        End If

        '' gestisce gli enumerators, che vengono invocati su for each
        If Me.TestModifiers(SymbolModifiers.Enumerator) Then
            Return True

        ElseIf prjItem IsNot Nothing Then
            '' gestisce le implementazioni delle interfacce e i gestori di eventi
            If prjItem.FindInterfaceName(Me, Nothing) IsNot Nothing Then Return True

            If prjItem.FindEventSourceName(Me, Nothing, True) IsNot Nothing Then Return True

            '' i membri pubblici delle classi rese anche come interfaccia
            If prjItem.RenderMode = ClassRenderMode.ClassAndInterface AndAlso Me.IsPublic Then
                Return True
            End If

        End If
        Return False
    End Function

    ' determina se il Symbol proviene dal progetto prj
    Public Function IsInProject(ByVal prj As VBProject) As Boolean
        Return prj.Symbol.Equals(Me.GetProjectSymbol())
    End Function

    ' restituisce True se il Kind corrisponde a uno dei valori
    Public Function IsKindOf(ByVal ParamArray symbolKinds() As SymbolKind) As Boolean
        For Each value As SymbolKind In symbolKinds
            If Me.Kind = value Then Return True
        Next
        Return False
    End Function

    ' determina se il parametro è ByRef secondo il pragma "lateboundmethods".
    ' Il parametro callingSymbol può essere Nothing
    Public Function IsLateBoundByrefParameter(ByVal methodName As String, ByVal paramIndex As Integer, ByVal callingSymbol As VBSymbol) As Boolean
        ' localizza il simbolo invocante
        If callingSymbol Is Nothing Then callingSymbol = Me

        Dim pragma As VBPragma = callingSymbol.SearchPragma("lateboundmethods")
        Return pragma IsNot Nothing AndAlso ParseHelpers.IsWordMatch(methodName, pragma.Arguments(0)) AndAlso _
            ParseHelpers.IsWordMatch(paramIndex.ToString, pragma.Arguments(1)) AndAlso _
            ParseHelpers.IsWordMatch(callingSymbol.Name, pragma.Arguments(2))
    End Function

    ' determina se il metodo è late bound, ossia se il primo parametro è "lateboundparams§"
    Public Function IsLateBoundMethod() As Boolean
        ' A late-bound method is marked by a first parameter named "lateboundparams§".
        Return ParametersCount > 0 AndAlso Parameters(0).Name = "lateboundparams§"
    End Function

    ' determina che il simbolo rappresenti un metodo Sub o Function
    Public Function IsMethod() As Boolean
        Return IsMethod(True)
    End Function

    ' determina che il simbolo rappresenti un metodo Sub o Function, con la possibilità di
    ' escludere le dichiarazioni DLL
    Public Function IsMethod(ByVal includeDeclares As Boolean) As Boolean
        Return (Kind = SymbolKind.Function OrElse Kind = SymbolKind.Sub) AndAlso (includeDeclares OrElse Not IsDeclare())
    End Function

    ' determina che il simbolo rappresenti un metodo SUB, Property o Function
    Public Function IsMethodOrProperty() As Boolean
        Return Me.IsKindOf(SymbolKind.Sub, SymbolKind.Function, SymbolKind.Property)
    End Function

    '' Determina che il simbolo corrente sia una property non default con parametri
    Public Function IsNonDefaultPropertyWithParameters() As Boolean
        Dim symb As VBSymbol = Me
        Return symb.Kind = SymbolKind.Property AndAlso Me.ParametersCount > 0 AndAlso Not symb.IsDefaultMember
    End Function

    Public Function IsObject() As Boolean
        If Me.TypeSymbol Is Nothing Then
            ' simbolo senza tipo
            Return Me.TypeName.IsAnyOf("object", "variant", "form", "mdiform", "control")
        End If

        Select Case Me.TypeSymbol.Kind
            Case SymbolKind.Class, SymbolKind.Form, SymbolKind.UserControl, SymbolKind.UserDocument
                Return True
            Case SymbolKind.PrimitiveType
                Return Me.TypeSymbol.Name.IsAnyOf("object", "variant", "form", "mdiform", "control")
            Case Else
                Return False
        End Select
    End Function

    Public Function IsOptionalParameter() As Boolean
        Return Kind = SymbolKind.Parameter AndAlso TestModifiers(SymbolModifiers.Optional)
    End Function

    ' determina che il simbolo sia passato a un parametro ByRef che viene assegnato
    Private Function IsPassedToByrefParameter(ByVal pendingSymbols As Stack(Of VBSymbol), ByVal argMethod As VBArgument, ByVal callingSymbol As VBSymbol) As Boolean
        If pendingSymbols IsNot Nothing AndAlso pendingSymbols.Contains(Me) Then Return False

        Dim methSymbol As VBSymbol = argMethod.Symbol
        If methSymbol Is Nothing Then Return False

        ' se non è un metodo o un evento analizza gli operandi
        If Not methSymbol.IsMethod AndAlso methSymbol.Kind <> SymbolKind.Event Then
            For Each arg As VBArgument In argMethod.Operands
                If Me.IsPassedToByrefParameter(pendingSymbols, arg, Nothing) Then Return True
            Next
            Return False
        End If

        '' cerca all'interno degli argomenti del metodo chiamato
        For k As Integer = 0 To argMethod.Operands.Count - 1
            Dim opr As VBArgument = argMethod.Operands(k)
            Dim argIndex As Integer = -1

            If opr.Symbol IsNot Nothing Then
                If opr.Symbol.IsSameSymbol(Me) Then
                    ' Passing an array element (index operands present) passes the element, not
                    ' the array itself.
                    If Not IsArray() OrElse opr.Operands.Count <= 0 Then
                        argIndex = k
                    End If
                ElseIf opr.Symbol.Name = ":=" AndAlso opr.Operands(1).Symbol.IsSameSymbol(Me) Then
                    If Not IsArray() OrElse opr.Operands(1).Operands.Count <= 0 Then
                        argIndex = methSymbol.GetParameterIndex(opr.Operands(0).Symbol.Name)
                    End If
                End If

                If argIndex >= 0 Then
                    If methSymbol.IsLateBoundMethod Then
                        ' se il metodo è late bound determina se il parametro è ByRef
                        Return argMethod.Symbol.IsLateBoundByrefParameter(methSymbol.Name, k, callingSymbol)
                    ElseIf argIndex < methSymbol.ParametersCount Then
                        Dim param As VBSymbol = methSymbol.Parameters(argIndex)
                        If param.IsByrefParameter Then
                            ' Me is pushed while the callee parameter is examined, so cycles end.
                            ' Finally pops Me even on an early Return.
                            Try
                                If pendingSymbols Is Nothing Then pendingSymbols = New Stack(Of VBSymbol)
                                pendingSymbols.Push(Me)
                                If param.IsAssigned(pendingSymbols) Then Return True
                            Finally
                                pendingSymbols.Pop()
                            End Try
                        ElseIf argMethod.Symbol.IsDeclare AndAlso param.TypeName = "String" Then
                            Return True
                        End If
                    End If
                End If

                '' devono venire analizzati anche gli argomenti dei children
                If Me.IsPassedToByrefParameter(pendingSymbols, opr, Nothing) Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    Public Function IsProjectItem() As Boolean
        Return TypeOf Value Is VBProjectItem
    End Function

    Public Function IsPublic() As Boolean
        Select Case Scope
            Case SymbolScope.Public
                Return True
            Case SymbolScope.Private, SymbolScope.Friend
                Return False
            Case Else
                ' le costanti al di fuori dei blocchi di codice non sono pubbliche
                If Kind = SymbolKind.Const AndAlso Parent IsNot Nothing AndAlso _
                    Not Parent.IsCodeBlock Then Return False

                ' With no explicit scope, constants outside code blocks and class variables are
                ' private. Everything else is public.
                Return Not Kind = SymbolKind.ClassVar
        End Select
    End Function

    ''' <summary>
    ''' Determina che il simbolo corrente sia mai stato referenziato
    ''' </summary>
    ''' <param name="recurse">
    ''' TRUE se bisogna esaminare tutti i simboli referenziati dai simboli referenzianti,
    ''' FALSE se basta l'esame degli immediati referenzianti
    ''' </param>
    Public Function IsReferenced(ByVal recurse As Boolean) As Boolean
        Return IsReferenced(recurse, Nothing)
    End Function

    ''' <summary>
    ''' Determina che il simbolo corrente sia mai stato referenziato
    ''' </summary>
    ''' <param name="recurse">
    ''' TRUE se bisogna esaminare tutti i simboli referenziati dai simboli referenzianti,
    ''' FALSE se basta l'esame degli immediati referenzianti
    ''' </param>
    ''' <param name="pendingSymbols">
    ''' Uno stack di simboli correntemente in valutazione, oppure Nothing
    ''' </param>
    Private Function IsReferenced(ByVal recurse As Boolean, ByVal pendingSymbols As Stack(Of VBSymbol)) As Boolean
        ' determina se il simbolo è di quelli sempre referenziati
        If IsImplicitlyReferenced() Then Return True

        ' form e data environment possono essere referenziati tramite l'istanza di default
        If Me.Kind = SymbolKind.Form AndAlso Me.GetProjectItem.Project.FormInstances.Item(Me.Name).IsReferenced(recurse) Then
            Return True
        ElseIf Me.Kind = SymbolKind.DataEnvironment AndAlso GetProjectItem.Project.DataEnvironmentInstances.Item(Name).IsReferenced(recurse) Then
            Return True
        End If

        '' controlla il pragma MarkAsReferenced
        If Me.GetBooleanPragma("markasreferenced", False) Then Return True

        '' nei progetti resi come dll i simboli pubblici possono essere marcati come referenziati
        Dim symbolProjectItem As VBSymbol = GetProjectItemSymbol
        If symbolProjectItem IsNot Nothing Then
            Dim currProjectItem As VBProjectItem = symbolProjectItem.GetProjectItem
            If currProjectItem.Project.RenderAsDll Then
                ' ScopeText ends with a trailing space, hence "Public ".
                If currProjectItem.Symbol.ScopeText.IsAnyOf("Public ") AndAlso Me.GetBooleanPragma("markpublicasreferenced", False) Then
                    If Me.IsProjectItem OrElse currProjectItem.PublicSymbols.Contains(Me) Then
                        Return True
                    End If
                End If
            End If
        End If

        '' nel caso in cui non abbia referenze restituisce false
        If _referencingSymbols Is Nothing OrElse _referencingSymbols.Count = 0 Then Return False

        '' inutile andare avanti: ha almeno un riferimento
        If Not recurse Then Return True

        '' inizializza pendingSymbols se è nothing
        If pendingSymbols Is Nothing Then
            pendingSymbols = New Stack(Of VBSymbol)
        End If
        pendingSymbols.Push(Me)

        Dim referenced As Boolean = False

        '' il simbolo è referenziato se almeno uno dei referenzianti è referenziato
        For Each symb As VBSymbol In _referencingSymbols
            Dim symbToCheck As VBSymbol = symb
            ' Accessors are checked through their parent property symbol.
            If symb.IsKindOf(SymbolKind.PropertyGet, SymbolKind.PropertyLet, SymbolKind.PropertySet) Then symbToCheck = symb.Parent
            ' Symbols already on the stack are skipped, so reference cycles end.
            If Not pendingSymbols.Contains(symbToCheck) Then
                referenced = symbToCheck.IsReferenced(True, pendingSymbols)
                If referenced Then Exit For
            End If
        Next

        pendingSymbols.Pop()
        Return referenced
    End Function

    Public Function IsSameSymbol(ByVal symb As VBSymbol) As Boolean
        ' Name equality alone is enough. A different symbol with the same name, such as a
        ' shadowing local in another scope, counts as the same.
        Return Me Is symb OrElse EqualStrings(Me.Name, symb.Name)
    End Function

    ' Restituisce TRUE se il simbolo ha un tipo scalare
    Public Function IsScalar() As Boolean
        ' The assumed type is checked first. Variant and Object are never scalar by type.
        If AssumedType.IsAnyOf("Boolean", "Byte", "Integer", "Long", "Single", "Double", "Currency", "Date", "String") Then Return True

        Select Case Kind
            Case SymbolKind.Const, SymbolKind.Literal, SymbolKind.PrimitiveType, SymbolKind.Enum
                Return True
            Case Else
                Return IsEnumValue() OrElse Name.IsAnyOf("Null", "Empty")
        End Select
    End Function

    ''' <summary>
    ''' Determina che il simbolo sia una data non array
    ''' </summary>
    Public Function IsScalarDate() As Boolean
        Return (TypeName = "Date" OrElse NetType Is Types.Date) AndAlso Not IsArray()
    End Function

    ' restituisce True se la variable è un array con dimensioni note staticamente
    Public Function IsStaticArray() As Boolean
        Return IsArray() AndAlso TypeOf Value Is Array AndAlso CType(Value, Array).Length <> 0
    End Function

    '' restituisce TRUE se il symbol punta a un simbolo del tipo stdole.StdPicture
    Public Function IsStdPicture() As Boolean
        Return IsStdPicture(False)
    End Function

    '' restituisce TRUE se il symbol punta a un simbolo del tipo stdole.StdPicture,
    '' oppure a un'icona se il parametro includeIcons è True
    Public Function IsStdPicture(ByVal includeIcons As Boolean) As Boolean
        If TypeSymbol Is Nothing Then Return False
        Return IsPictureTypeName(TypeSymbol.FullName) OrElse IsPictureTypeName(TypeSymbol.TypeName) _
            OrElse (includeIcons AndAlso TypeSymbol.FullName = "Icon")
    End Function

    Public Function IsTypeRequired() As Boolean
        ' Property, EnumItem and Literal have a type but do not read one from the name at
        ' construction.
        Select Case Kind
            Case SymbolKind.Function, SymbolKind.PropertyGet, SymbolKind.TypeItem, _
                SymbolKind.ClassVar, SymbolKind.LocalVar, SymbolKind.Parameter, _
                SymbolKind.Const, SymbolKind.Component
                Return True
            Case Else
                Return False
        End Select

    End Function

    ' determina se un UDT richiede la clonazione
    Public Function IsUDTRequiringCloning(ByVal prjItem As VBProjectItem) As Boolean
        ' .NET UDTs need cloning only when they implement ICloneable. VB6 UDTs need it when they
        ' contain arrays, fixed strings or nested UDTs that need it.
        Dim symbType As VBSymbol = If(Kind = SymbolKind.Type, Me, EvalTypeSymbol(prjItem))

        If symbType IsNot Nothing AndAlso symbType.Kind = SymbolKind.Type Then
            ' per i tipi .NET verifica se implementano ICloneable
            Dim ty2 As Type = TryCast(symbType.Value, Type)
            If ty2 IsNot Nothing Then Return Types.ICloneable.IsAssignableFrom(ty2)
            For Each symbolChild As VBSymbol In symbType.Symbols
                If symbolChild.IsArray() Then
                    Return True
                ElseIf symbolChild.IsUDTRequiringCloning(prjItem) Then
                    Return True
                ElseIf symbolChild.IsFixedString AndAlso Not symbolChild.TestModifiers(SymbolModifiers.UseSystemString) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ' determina se un UDT richiede l'inizializzazione;
    ' se acceptArray è false restituisce False se il simbolo è un array
    Public Function IsUDTRequiringInitialization(ByVal prjItem As VBProjectItem) As Boolean
        Return IsUDTRequiringInitialization(prjItem, False)
    End Function

    Public Function IsUDTRequiringInitialization(ByVal prjItem As VBProjectItem, ByVal acceptArray As Boolean) As Boolean
        If acceptArray OrElse Not Me.IsArray() Then
            Dim symbType As VBSymbol = EvalTypeSymbol(prjItem)

            If symbType Is Nothing OrElse symbType.Kind <> SymbolKind.Type Then Return False
            Dim ty2 As Type = TryCast(symbType.Value, Type)
            ' A .NET UDT needs initialization when it has a constructor taking a Boolean.
            If ty2 IsNot Nothing Then Return ty2.GetConstructor(New Type() {Types.Boolean}) IsNot Nothing
            For Each symbolChild As VBSymbol In symbType.Symbols
                ' ArrayRank is -1 for non-arrays, so scalar members pass this test. Arrays whose
                ' rank is unknown (0) or known only by rank are skipped. ArrayRank > 0 means a
                ' dimensioned array member.
                If symbolChild.ArrayRank <> 0 AndAlso Not symbolChild.IsUnitializedArray Then
                    If symbolChild.ArrayRank > 0 Then
                        Return True
                    ElseIf symbolChild.FixedStringSize.Length > 0 Then
                        Return True
                    ElseIf symbolChild.IsUDTRequiringInitialization(prjItem) Then
                        Return True
                    ElseIf symbolChild.IsAutoInstancing AndAlso Not symbolChild.GetBooleanPragma("autonew", False) Then
                        Return True
                    ElseIf symbolChild.IsVB6Variant AndAlso Not symbolChild.IsArray Then
                        Return True
                    End If
                End If
            Next
        End If

        Return False
    End Function

    ' il simbolo è un array di cui è noto soltanto il rank
    Public Function IsUnitializedArray() As Boolean
        ' Value holds only the rank as an Integer, as set by SetArrayRank.
        Return IsArray() AndAlso TypeOf Value Is Integer
    End Function

    ' determina che il simbolo possa essere oggetto di una assegnazione.
    Public Function IsVariableComponentOrParameter() As Boolean
        Select Case Kind
            Case SymbolKind.ClassVar, SymbolKind.LocalVar, SymbolKind.Parameter, SymbolKind.Component
                Return True
            Case Else
                Return False
        End Select
    End Function

    ' determina che il simbolo sia una variabile, un parametro o una costante
    Public Function IsVariableOrConstant() As Boolean
        Select Case Kind
            Case SymbolKind.EnumItem, SymbolKind.ClassVar, SymbolKind.LocalVar, _
                SymbolKind.Parameter, SymbolKind.Const, SymbolKind.Component
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function IsVariableOrParameter() As Boolean
        Return IsVariableOrParameter(False)
    End Function

    Public Function IsVariableOrParameter(ByVal includeTypeItems As Boolean) As Boolean
        Select Case Kind
            Case SymbolKind.TypeItem
                Return includeTypeItems
            Case SymbolKind.ClassVar, SymbolKind.LocalVar, SymbolKind.Parameter
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function IsVariant() As Boolean
        Return EqualStrings(AssumedType, "Variant")
    End Function

    ' determina che il simbolo abbia tipo assunto variant o object
    Public Function IsVariantOrObject() As Boolean
        Return AssumedType.IsAnyOf("Variant", "Object")
    End Function

    ' restituisce TRUE se il simbolo è di tipo variant e ha valore scalare
    Public Function IsVariantScalar() As Boolean
        If Not _isVariantScalar.HasValue Then
            _isVariantScalar = IsVariantScalar(Nothing)
        End If
        ' This is cached after the first evaluation, like IsAssigned.
        Return _isVariantScalar.Value
    End Function

    Private Function IsVariantScalar(ByVal pendingSymbols As Stack(Of VBSymbol)) As Boolean
        If Kind = SymbolKind.Parameter AndAlso Me.IsVariant AndAlso Me.Parent IsNot Nothing AndAlso Me.Parent.Statement IsNot Nothing _
            AndAlso Me.GetBooleanPragma("inferscalar", False) _
        Then
            Dim tokenName As String = "\b" & Name & "\b"
            Dim memberAccessPattern As String = tokenName & "[\.\(!]"
            Dim prjItem As VBProjectItem = Parent.Statement.ProjectItem
            For k As Integer = Parent.Statement.StatementIndex + 1 To prjItem.Statements.Count - 1
                Dim stat As VBStatement = prjItem.Statements(k)

                ' esce non appena trova la fine della procedura
                If stat.IsProcedureEnd() Then Return True

                If stat.Keyword = "set" Then
                    ' un'istruzione Set che coinvolge il simbolo lo rende non scalare
                    If stat.HasArguments AndAlso stat.Arguments.Count = 2 AndAlso (stat.Arguments(0).Symbol.IsSameSymbol(Me) OrElse stat.Arguments(1).Symbol.IsSameSymbol(Me)) Then Return False
                ElseIf stat.HasArguments Then
                    Dim code As String = stat.CodeText
                    If Regex.IsMatch(code, tokenName, RegexOptions.IgnoreCase) Then
                        ' Member access, indexing or a bang after the name means the value is used
                        ' as an object or array.
                        If Regex.IsMatch(code, memberAccessPattern, RegexOptions.IgnoreCase) Then
                            Return False
                        End If
                        For Each arg As VBArgument In stat.Arguments
                            If Not IsVariantScalarParameter(pendingSymbols, arg, Nothing) Then Return False
                        Next
                    End If
                End If
            Next
        End If

        Return False
    End Function

    Private Function IsVariantScalarParameter(ByVal pendingSymbols As Stack(Of VBSymbol), ByVal argMethod As VBArgument, ByVal callingSymbol As VBSymbol) As Boolean
        If pendingSymbols Is Nothing OrElse Not pendingSymbols.Contains(Me) Then
            Dim methSymbol As VBSymbol = argMethod.Symbol
            If methSymbol Is Nothing Then
                ' An unresolved symbol puts no constraint on scalarity.
                Return True
            End If

            ' se non è un metodo o un evento analizza gli operandi
            If Not methSymbol.IsMethod AndAlso methSymbol.Kind <> SymbolKind.Event Then
                For Each arg As VBArgument In argMethod.Operands
                    If Not Me.IsVariantScalarParameter(pendingSymbols, arg, Nothing) Then Return False
                Next
                Return True
            End If

            For k As Integer = 0 To argMethod.Operands.Count - 1
                Dim opr As VBArgument = argMethod.Operands(k)
                Dim argIndex As Integer = -1

                If opr.Symbol IsNot Nothing Then
                    If opr.Symbol.IsSameSymbol(Me) Then
                        If Not IsArray() OrElse opr.Operands.Count <= 0 Then
                            argIndex = k
                        End If
                    ElseIf opr.Symbol.Name = ":=" AndAlso opr.Operands(1).Symbol.IsSameSymbol(Me) Then
                        If Not IsArray() OrElse opr.Operands(1).Operands.Count <= 0 Then
                            argIndex = methSymbol.GetParameterIndex(opr.Operands(0).Symbol.Name)
                        End If
                    End If

                    If argIndex >= 0 Then
                        If methSymbol.IsLateBoundMethod Then
                            Return False
                        ElseIf argIndex < methSymbol.ParametersCount Then
                            Dim param As VBSymbol = methSymbol.Parameters(argIndex)
                            If param.IsVariant Then
                                ' i parametri variant dei Declare non sono considerati scalari
                                If argMethod.Symbol.IsDeclare Then Return False
                                Try
                                    If pendingSymbols Is Nothing Then pendingSymbols = New Stack(Of VBSymbol)
                                    pendingSymbols.Push(Me)
                                    If Not param.IsVariantScalar(pendingSymbols) Then Return False
                                Finally
                                    pendingSymbols.Pop()
                                End Try
                            Else
                                If Not param.IsScalar Then Return False
                            End If
                        End If
                    End If

                    ' analizza anche gli operandi dell'argomento
                    If Not IsVariantScalarParameter(pendingSymbols, opr, Nothing) Then Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Determina che il simbolo sia di tipo VB6.Variant
    ''' </summary>
    ''' <returns>
    ''' True se la verifica del NetType o del NetTypeName dà esito positivo, false altrimenti
    ''' </returns>
    Public Function IsVB6Variant() As Boolean
        Return NetType Is Types.VB6Variant OrElse GetNetTypeName(Nothing).IsAnyOf(Types.VB6Variant.Name, Types.VB6Variant.FullName)
    End Function

    ''' <summary>
    ''' Determina che il simbolo sia un VB6Variant reso come Object
    ''' </summary>
    ''' <returns>
    ''' True se il simbolo è un parametro opzionale VB6Variant, oppure un parametro per cui il
    ''' pragma changetype(Variant,VB6Variant,Object) è attivo. False altrimenti.
    ''' </returns>
    Public Function IsVB6VariantRenderedAsObject() As Boolean
        If IsVB6Variant() Then
            If IsOptionalParameter() Then Return True

            If Kind = SymbolKind.Parameter AndAlso Not IsArray() Then
                ' esclude l'ultimo parametro di propertylet e set
                If Parent Is Nothing OrElse Parent.Kind <> SymbolKind.PropertyLet AndAlso _
                    Parent.Kind <> SymbolKind.PropertySet OrElse Parent.ParametersCount <= 0 OrElse _
                    Parent.Parameters(Parent.ParametersCount - 1) IsNot Me _
                Then
                    Dim pr1 As VBPragma = GetChangeVariantToVB6VariantPragma()
                    If pr1 IsNot Nothing AndAlso pr1.Arguments(2).IsAnyOf("Object") Then Return True
                End If
            End If
        End If
        Return False
    End Function

    ' restituisce TRUE se il simbolo corrente rappresenta un VBControlExtender
    Public Function IsVBControlExtender() As Boolean
        Return TypeSymbol IsNot Nothing AndAlso _
             (TypeSymbol.NetType Is Types.VB6VBControlExtender OrElse TypeSymbol.Name = "VBControlExtender")
    End Function

    '' returns True if the symbol is derived from Microsoft.VisualBasic.PowerPacks.XXXX
    Private Function IsVBPowerPackType(ByVal type As Type) As Boolean
        Return type.Namespace = "Microsoft.VisualBasic.PowerPacks" AndAlso type.Name.IsAnyOf("LineShape", "RectangleShape", _
            "OvalShape", "SimpleShape", "Shape", "DataRepeater")
    End Function

    '' restituisce TRUE se la property deve preservare il tipo di assegnamento (Let o Set)
    Public Function MustPreserveAssignmentKind() As Boolean
        If Kind = SymbolKind.Property Then
            ' se l'ultimo parametro è di tipo PropertyAssignmentKind restituisce True
            Dim prmLast As VBSymbol = LastParameter
            ' A last parameter of type PropertyAssignmentKind always means True.
            If prmLast IsNot Nothing AndAlso prmLast.NetType Is Types.PropertyAssignmentKind Then
                Return True
            End If

            Dim symbPD As VBPropertyData = GetPropertyData()
            If symbPD Is Nothing OrElse (symbPD.LetSymbol Is Nothing AndAlso symbPD.SetSymbol Is Nothing) Then Return False
            ' A Let whose value parameter is scalar never needs the assignment kind.
            If symbPD.LetSymbol IsNot Nothing AndAlso symbPD.LetSymbol.LastParameter.IsScalar() Then Return False
            Select Case Me.GetEnumPragma("preservepropertyassignmentkind", ThreeValueMode.No)
                Case ThreeValueMode.Yes
                    ' Yes applies only when both Let and Set exist. Force always applies.
                    Return symbPD.LetSymbol IsNot Nothing AndAlso symbPD.SetSymbol IsNot Nothing
                Case ThreeValueMode.No
                    Return False
                Case ThreeValueMode.Force
                    Return True
            End Select

        End If
        Return False
    End Function

    ''' <summary>
    ''' Aggiunge il suffisso Class al nome del tipo, se il simbolo lo richiede
    ''' </summary>
    ''' <param name="typeName">
    ''' Il nome del tipo; se non è specificato usa il NetName del simbolo
    ''' </param>
    ''' <returns>
    ''' Il nome del tipo, con il suffisso Class se necessario
    ''' </returns>
    Public Function NetNameWithClassSuffix(ByVal typeName As String) As String
        ' Se il tipo non è stato passato, ricava quello proprio
        If String.IsNullOrEmpty(typeName) Then typeName = NetName

        If TestModifiers(SymbolModifiers.UseClassSuffix) Then
            ' "Class" goes before a trailing ")" or at the very end. So "Widget" becomes
            ' "WidgetClass" and "List(Of Widget)" becomes "List(Of WidgetClass)".
            Return Regex.Replace(DropSquareBrackets(typeName), "(\)$|(?<!\))$)", "Class$0")
        End If

        Return typeName
    End Function

    Private Function ObjectClone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone
    End Function

    '' legge l'informazione del pragma arrayBounds e
    ' annota se l'array va presentato come ZeroBound, Shifted o VB6Array
    Public Sub ProcessArrayBoundsPragma()
        If IsArray Then

            ' look at pragmas before the default optimizations
            Select Case GetEnumPragma(Of ArrayBoundsOptions)("arraybounds", ArrayBoundsOptions.Unchanged)
                Case ArrayBoundsOptions.ForceVB6Array
                    SetModifiers(SymbolModifiers.UseVB6Array)
                Case ArrayBoundsOptions.VB6Array
                    ' VB6Array applies only with a known rank and a lower bound other than literal
                    ' 0.
                    If ArrayRank > 0 AndAlso HasNonzeroLBounds() Then SetModifiers(SymbolModifiers.UseVB6Array)
                Case ArrayBoundsOptions.ForceZero
                    SetModifiers(SymbolModifiers.UseZeroLBound)
                Case ArrayBoundsOptions.Shift
                    SetModifiers(SymbolModifiers.UseShiftedBounds)
                Case Else

            End Select

        End If
    End Sub

    ''' <summary>
    ''' Determina se il parametro può essere dichiarato ByVal
    ''' </summary>
    ''' <returns>
    ''' Vero se il simbolo può comparire nella signature del parent con attributo ByVal
    ''' </returns>
    Public Function RendersAsByVal() As Boolean
        Return RendersAsByVal(False)
    End Function

    Public Function RendersAsByVal(ByRef canUseByVal As Boolean) As Boolean
        If Me.Kind <> SymbolKind.Parameter Then Return False
        Dim symbParam As VBSymbol = Me
        If Me.TestModifiers(SymbolModifiers.ByVal) OrElse Me.TestModifiers(SymbolModifiers.ParamArray) Then Return True

        ' i parametri di metodi referenziati implicitamente o che possono contenere oggetti restano ByRef
        Dim symbMethod As VBSymbol = symbParam.Parent
        ' Parameters of Declare methods, implicitly referenced methods, methods that can contain
        ' objects and non-methods always stay ByRef. Parent must not be Nothing.
        If Not symbMethod.IsMethod(False) OrElse symbMethod.IsImplicitlyReferenced OrElse symbMethod.TestModifiers(SymbolModifiers.CanContainObject) _
        Then
            Return False
        ElseIf symbMethod.IsExternal AndAlso Me.TestModifiers(SymbolModifiers.GraphicMethod) Then
            Return False

        ElseIf symbMethod.IsMethodOrProperty AndAlso symbMethod.IsDefaultMember Then
            Return True

        ElseIf symbMethod.IsPublic AndAlso symbMethod.Parent IsNot Nothing AndAlso TypeOf symbMethod.Parent.Value Is VBProjectItem Then
            ' se il metodo è pubblico in una classe resa come interfaccia, mantiene il ByRef
            Dim prjItemParent As VBProjectItem = symbMethod.Parent.GetProjectItem
            If prjItemParent IsNot Nothing AndAlso (prjItemParent.RenderMode = ClassRenderMode.ClassAndInterface OrElse prjItemParent.RenderMode = ClassRenderMode.Interface) Then
                Return False
            End If
        End If

        ' un parametro non assegnato può essere ByVal, secondo il pragma usebyval
        If Not IsAssigned() Then
            ' UDT parameters always stay ByRef. With usebyval set to Yes, an explicit ByRef is
            ' still kept. Force makes the parameter ByVal regardless.
            If TypeSymbol IsNot Nothing AndAlso TypeSymbol.Kind = SymbolKind.Type Then Return False
            canUseByVal = True
            Select Case Me.GetEnumPragma("usebyval", ThreeValueMode.No)
                Case ThreeValueMode.Yes
                    Return Not TestModifiers(SymbolModifiers.ByRef)
                Case ThreeValueMode.No
                    Return False
                Case ThreeValueMode.Force
                    Return True
            End Select
        End If

        Return False

    End Function

    ' determina se il simbolo richiede il supporto dei default member
    Public Function RequiresDefaultMemberSupport(ByVal defValue As Boolean) As Boolean
        ' le variabili Variant che non possono contenere oggetti non richiedono il supporto
        If Not IsExternal() AndAlso IsVariant() AndAlso IsKindOf(SymbolKind.LocalVar, SymbolKind.ClassVar) AndAlso Not Me.TestModifiers(SymbolModifiers.CanContainObject) Then Return False
        Return GetBooleanPragma("defaultmembersupport", defValue)
    End Function

    ' determina che tra i simboli locali sia presente almeno un oggetto disposable
    Public Function RequiresVariablesCleanUp() As Boolean
        Return GetDisposableChildren.Length <> 0
    End Function

    ' Ricerca nella collection Pragma i dati del pragma cercato
    Public Function SearchPragma(ByVal name As String, ByVal ParamArray arguments() As Object) As VBPragma
        Dim symb As VBSymbol = Me

        ' se il simbolo non ha pragma e il pragma non è ricorsivo, non c'è nulla da cercare
        If Me.PragmaCount = 0 AndAlso Not VBPragmaInfo.PragmaDictionary.Item(name.ToLower).Recurse Then Return Nothing

        While symb IsNot Nothing AndAlso symb.PragmaCount = 0
            symb = symb.Parent
        End While
        If symb Is Nothing Then Return Nothing

        Return symb.Pragmas.Search(name, arguments)
    End Function

    ''' <summary>
    ''' Imposta il rank dell'array se non è ancora noto, tenendo conto del pragma arrayrank
    ''' </summary>
    Public Sub SetArrayRank(ByVal rank As Integer)
        If ArrayRank = 0 Then
            ' check is array rank was forced by pragma arrayrank(<num>)
            Dim n As Integer = GetArrayRankPragma(0)
            If n <> 0 Then rank = n
            ' ignora rank nulli o negativi
            If rank > 0 Then
                Value = rank
                ' A return variable passes its rank on to the function that owns it.
                If TestModifiers(SymbolModifiers.ReturnVariable) Then Parent.SetArrayRank(rank)
            End If
        End If
    End Sub

    Public Sub SetModifiers(ByVal bits As SymbolModifiers)
        Modifiers = Modifiers Or bits
    End Sub

    Public Sub SetTypeGetPutSupport()
        ' The modifier check stops repeated work and recursion through nested Types.
        If Kind = SymbolKind.Type AndAlso Not TestModifiers(SymbolModifiers.RequiresGetPutSupport) Then
            SetModifiers(SymbolModifiers.RequiresGetPutSupport)
            For Each symb As VBSymbol In Symbols
                If symb.TypeSymbol IsNot Nothing AndAlso symb.TypeSymbol.Kind = SymbolKind.Type Then
                    symb.TypeSymbol.SetTypeGetPutSupport()
                End If
            Next
        End If
    End Sub

    ' determina se il symbol corrente supporta il late binding.
    Public Function SupportsLateBinding() As Boolean
        If NetType Is GetType(System.Windows.Forms.Control.ControlCollection) Then
            Return False
        Else
            Dim typ As String = GetNetTypeName(TypeName)

            If String.IsNullOrEmpty(typ) AndAlso NetType IsNot Nothing Then typ = NetType.Name

            Return TypeSupportsLateBinding(typ)
        End If
    End Function

    Public Function SupportsVariantConversion() As Boolean
        Return SupportsVariantConversion(False)
    End Function

    Public Function SupportsVariantConversion(ByVal generatingCode As Boolean) As Boolean
        Dim ty As Type = NetType
        If ty Is Nothing Then ty = TryCast(Value, Type)
        If ty IsNot Nothing Then
            ' verifica se esiste la conversione implicita dal tipo a VB6Variant
            Dim ty2 As Type = Types.VB6Variant
            Dim mi1 As Reflection.MethodInfo = ty2.GetMethod("op_Implicit", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static, Nothing, Reflection.CallingConventions.Standard, New Type() { _
            ty}, Nothing)
            ' Conversion is supported in either direction through an implicit operator.
            If mi1 IsNot Nothing AndAlso mi1.ReturnParameter.ParameterType Is ty2 Then
                Return True
            Else
                ' verifica se il tipo implementa la conversione implicita da VB6Variant
                Dim mi2 As Reflection.MethodInfo = ty.GetMethod("op_Implicit", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static, Nothing, Reflection.CallingConventions.Standard, New Type() {ty2}, Nothing)
                Return mi2 IsNot Nothing AndAlso mi2.ReturnParameter.ParameterType Is ty
            End If
        ElseIf Not IsProjectItem() OrElse Kind = SymbolKind.Module Then
            Return False
        Else
            ' Interface and skeleton classes support it only while code is being generated.
            ' Modules never do.
            If Not generatingCode Then
                Select Case GetProjectItem().RenderMode
                    Case ClassRenderMode.Interface, ClassRenderMode.Skeleton
                        Return False
                    End Select
            End If

            ' per le classi del progetto decide il pragma variantconversionsupport
            Return GetBooleanPragma("variantconversionsupport", False)
        End If
    End Function

    Public Function TestModifiers(ByVal bits As SymbolModifiers) As Boolean
        ' Every requested bit must be set. Passing no bits always returns True.
        Return (Modifiers And bits) = bits
    End Function

    Public Function TranslateEvent(ByVal eventName As String) As String
        Dim translateEventsText As String = GetTextPragma("translateevents", String.Empty)
        If translateEventsText.Length > 0 Then
            ' Takes the text after "eventName=" up to the next word boundary. For example, with
            ' "Click=Tap", Click becomes Tap.
            Dim m As Match = Regex.Match(translateEventsText, "\b" & eventName & "=(?<newname>.+?)\b", RegexOptions.IgnoreCase)
            If m.Success Then eventName = m.Groups("newname").Value
        End If
        Return eventName
    End Function
#End Region

    ' tipo assunto del simbolo, tenendo conto del pragma assumetype
    Private ReadOnly Property AssumedType() As String
        Get
            If _assumedType Is Nothing Then
                _assumedType = GetTextPragma("assumetype", TypeName)
            End If
            Return _assumedType
        End Get
    End Property

    ' restituisce la lunghezza delle stringhe a lunghezza fissa (String * n)
    Public ReadOnly Property FixedStringSize() As String
        Get
            If TypeName.IndexOf("*"c) >= 0 Then
                ' Returns the text after the first '*'. For example, "String*10" gives "10".
                Return TypeName.Split(New Char() {"*"c})(1)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property FullName() As String
        Get
            Dim symbolName As String = Name
            If Me.Parent IsNot Nothing Then
                ' gli elementi di un enum sono qualificati con il nome dell'enum
                If Kind = SymbolKind.EnumItem Then
                    ' Enum items are qualified as "EnumName.ItemName". Other symbols are qualified
                    ' only under a project reference.
                    Return Parent.FullName & "." & symbolName
                ElseIf Parent.Kind = SymbolKind.PrjReference Then
                    ' se il simbolo appartiene a un progetto referenziato cerca di individuare
                    ' il nome di namespace del simbolo.
                    symbolName = Parent.Name & "." & symbolName
                    Dim projectReference As VBProjectReference = TryCast(Parent.Value, VBProjectReference)
                    If projectReference IsNot Nothing AndAlso Not String.IsNullOrEmpty(projectReference.NamespaceName) Then
                        Dim newNamespaceName As String = projectReference.NamespaceName & "." & Name
                        ' A namespace-qualified name is used only when it resolves to a .NET type.
                        If ConvertTypeNameToNetType(newNamespaceName, Nothing, False) IsNot Nothing Then symbolName = newNamespaceName
                    End If
                End If
            End If
            Return symbolName
        End Get
    End Property

    Public ReadOnly Property FullNetName() As String
        Get
            Dim symbolName As String = NetName

            ' se il padre è un Project Reference cerca di individuare
            ' il nome del namespace
            If Me.Parent IsNot Nothing Then
                If Kind = SymbolKind.EnumItem Then
                    Return Parent.FullNetName & "." & symbolName
                ElseIf Parent.Kind = SymbolKind.PrjReference Then
                    Dim symbolReference As VBSymbol = Parent

                    symbolName = symbolReference.NetName & "." & NetName
                    Dim projectReference As VBProjectReference = TryCast(symbolReference.Value, VBProjectReference)
                    If projectReference IsNot Nothing AndAlso Not String.IsNullOrEmpty(projectReference.NamespaceName) Then
                        Dim newNamespaceName As String = projectReference.NamespaceName & "." & NetName
                        If ConvertTypeNameToNetType(newNamespaceName, Nothing, False) IsNot Nothing Then symbolName = newNamespaceName
                    End If
                End If
            End If

            Return symbolName
        End Get
    End Property

    Public ReadOnly Property HasSymbols() As Boolean
        Get
            Return _symbols IsNot Nothing AndAlso _symbols.Count > 0
        End Get
    End Property

    Public ReadOnly Property LastParameter() As VBSymbol
        Get
            ' restituisce l'ultimo parametro dell'elenco, se esiste
            Return If(ParametersCount > 0, Parameters(ParametersCount - 1), Nothing)
        End Get
    End Property

    Public Property NetName() As String
        Get
            If _netName Is Nothing Then _netName = GetNetName(Nothing)
            Return _netName
        End Get
        Set(ByVal Value As String)
            _netName = Value
        End Set
    End Property

    Public ReadOnly Property Parameters() As VBSymbolCollection
        Get
            ' A new collection is built on every access. Changes to it do not affect Symbols.
            Dim col As New VBSymbolCollection

            ' restituisce soltanto i child di tipo parametro
            If HasSymbols Then
                For Each symbChild As VBSymbol In Me.Symbols
                    If symbChild.Kind = SymbolKind.Parameter Then col.Add(symbChild)
                Next
            End If

            Return col
        End Get
    End Property

    Public ReadOnly Property ParametersCount() As Integer
        Get
            If HasSymbols Then Return Me.Parameters.Count
            Return 0
        End Get
    End Property

    Public ReadOnly Property PragmaCount() As Integer
        Get
            If _pragmas IsNot Nothing Then Return _pragmas.Count
            Return 0
        End Get
    End Property

    Public ReadOnly Property Pragmas() As VBPragmaCollection
        Get
            If _pragmas Is Nothing Then
                Dim parentPragma As VBPragmaCollection = Nothing
                If Me.Parent IsNot Nothing Then parentPragma = Me.Parent.Pragmas
                ' The parent chain is captured on first access. A Parent set later does not change
                ' it.
                _pragmas = New VBPragmaCollection(parentPragma)
            End If
            Return _pragmas
        End Get
    End Property

    ' ricerca dello scope effettivo del simbolo, in base alla presenza del pragma SetScope
    Public ReadOnly Property ScopeText() As String
        Get
            Return GetScopeText(GetEnumPragma("setscope", Scope))
        End Get
    End Property

    Public ReadOnly Property Symbols() As VBSymbolCollection
        Get
            If _symbols Is Nothing Then _symbols = New VBSymbolCollection
            Return _symbols
        End Get
    End Property

    ' type name associated to current symbol
    Public Property TypeName() As String
        Get
            Return _typeName
        End Get
        Set(ByVal Value As String)
            _typeName = Value
            _assumedType = Nothing
        End Set
    End Property

End Class
