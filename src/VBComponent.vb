' Models a form element read from VB6 source as a tree of components. Each component keeps its
' children in Components, a Container link back up, a bag of raw VB6 property values and an
' optional NetType it maps to. Lookup helpers walk that tree, and property helpers read, rename
' and replace entries in Properties. Other helpers use reflection on NetType, or the symbol table
' for user controls, to find a property's .NET type, binary format or serialization visibility.
' NetName and GetNetName build the identifier used in generated code from the VB6 name and
' control-array Index. MoveChildComponentsToContainer flattens one level of the tree and shifts
' the moved children's coordinates.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports VBLibrary

<DebuggerDisplay("{Name}")>
Public Class VBComponent

    ''' <summary>
    ''' Direct children only; GetChildComponents flattens the whole subtree.
    ''' </summary>
    Public ReadOnly Components As New List(Of VBComponent)
    Public CompanionComponent As VBComponent
    ''' <summary>
    ''' The enclosing component; Parent follows this chain up to its outermost link.
    ''' </summary>
    Public Container As VBComponent
    Public DeltaLeft As Int32
    Public DeltaTop As Int32
    Public ReadOnly ExcludedProperties As New List(Of String)
    Public Name As String
    Public NetType As Type
    ''' <summary>
    ''' Raw property values keyed by VB6 property name. SetProperty, RemoveProperty and
    ''' RenameProperty change it, and GetPropertyValue reads it as a typed value.
    ''' </summary>
    Public ReadOnly Properties As New KeyValuePairList(Of String, Object)
    Public Symbol As VBSymbol
    Public TypeName As String

    ''' <summary>
    ''' Optional override for NetTypeName; Nothing means fall back to NetType, then TypeName.
    ''' </summary>
    Private _netTypeName As String
    ''' <summary>
    ''' Optional override for NetWrapperType; Nothing means NetType is returned.
    ''' </summary>
    Private _netWrapperType As Type

    'Default constructor
    Public Sub New()
    End Sub

    Public Sub New(ByVal name As String, typeName As String)
        Me.Name = name
        Me.TypeName = typeName
    End Sub

    Public Sub New(ByVal name As String, netType As Type, container As VBComponent)
        Me.Name = name
        Me.NetType = netType
        Me.Container = container
    End Sub

    ''' <summary>
    ''' Accepts control-array syntax: "Text1(3)" splits into name "Text1" and index 3, which must
    ''' equal the child's Index. A plain "Text1" keeps index -1, so it matches only a child without
    ''' an Index property. With recurse set, the search covers the whole subtree in depth-first
    ''' order and returns the first hit; Nothing if none matches.
    ''' </summary>
    Public Function GetChildComponent(childName As String, Optional ByVal recurse As Boolean = False) As VBComponent
        Dim name As String = childName
        Dim index As Integer = -1
        ' The lazy name group plus the anchored digits in trailing parentheses take only the last
        ' "(n)" as the index.
        Dim match As Match = Regex.Match(name, "^(?<name>.+?)\((?<index>\d+)\)$")
        If match.Success Then
            name = match.Groups("name").Value
            ' The digit string is converted implicitly to Integer.
            index = match.Groups("index").Value
        End If

        If Not recurse Then
            'Iterate over direct child components only
            For Each x In Components
                If EqualStrings(x.Name, name) AndAlso x.Index = index Then
                    Return x
                End If
            Next
        Else
            'Iterate over all child components
            For Each x In GetChildComponents(False)
                If EqualStrings(x.Name, name) AndAlso x.Index = index Then
                    Return x
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a depth-first, pre-order list: each child is followed by all its descendants before
    ''' the next sibling. includeSelf affects only the starting component, since nested calls always
    ''' pass True.
    ''' </summary>
    Public Function GetChildComponents(ByVal includeSelf As Boolean) As List(Of VBComponent)
        Dim list As New List(Of VBComponent)
        If includeSelf Then list.Add(Me)
        For Each x In Components
            list.AddRange(x.GetChildComponents(True))
        Next
        Return list
    End Function

    'Returns a numeric string corresponding to the index of the imageKey
    'input in the control's images, or a string.Empty if no such image was found.
    Public Shared Function GetImageIndex(ByVal imageListComp As VBComponent, ByVal imageKey As String) As String
        ' Scans list images 1 to NumListImages for a Key matching imageKey and returns the 1-based
        ' position as a string, so a match in the second slot gives "2". A missing component, an
        ' empty key or no stored count (which defaults to 0) all give String.Empty.
        If imageListComp IsNot Nothing AndAlso Not String.IsNullOrEmpty(imageKey) Then
            Dim numImages As Integer = imageListComp.GetPropertyValue("Images.NumListImages", 0)
            For i As Integer = 1 To numImages
                Dim key As String = FormatString("Images.ListImage§0.Key", i)
                If IsAnyOf(imageListComp.GetPropertyValue(key, String.Empty), imageKey) Then Return i
            Next
        End If
        Return String.Empty
    End Function

    Public Function GetMenuComponent() As VBComponent
        For Each x In Components
            ' Checks direct children only, comparing Type references.
            If x.NetType Is Types.VB6MainMenu Then Return x
        Next
        Return Nothing
    End Function

    Public Shared Function GetNetControlName(ByVal ctrlRef As String) As String
        Return VB6Utils.GetNetControlName(ctrlRef)
    End Function

    'Returns the name of this component in the .NET object hierarchy.
    Public Function GetNetName() As String
        ' A component with no container is the form itself and is addressed as "Me", unless it is
        ' a menu. Everything else, including top-level menus, is a member "Me.<NetName>".
        If Parent Is Nothing AndAlso NetType IsNot Types.VB6MainMenu AndAlso NetType IsNot Types.VB6Menu Then
            Return "Me"
        Else
            Return "Me." & NetName
        End If
    End Function

    ''' <summary>
    ''' Reads the binary-format attribute from the property that GetPropertyInfo finds; None when
    ''' the property or the attribute is absent.
    ''' </summary>
    Public Function GetPropertyFormat(ByVal propName As String) As VB6BinaryFormat
        Dim pi As Reflection.PropertyInfo = GetPropertyInfo(propName)
        If pi IsNot Nothing Then
            Dim attr As VB6BinaryPropertyAttribute = pi.GetCustomAttribute(Of VB6BinaryPropertyAttribute)()
            If attr IsNot Nothing Then Return attr.BinaryFormat
        End If
        Return VB6BinaryFormat.None
    End Function

    'Attempts to get PropertyInfo for propName recursing down VBComponent.NetType until reflection can find it.
    Public Function GetPropertyInfo(ByVal propName As String) As Reflection.PropertyInfo
        ' Asks each type in the chain, from NetType upward, only for its own public instance
        ' properties. A name redeclared in a derived type therefore resolves to the most derived
        ' declaration instead of several matches.
        Dim t As Type = NetType
        While t IsNot Nothing
            Dim pi = t.GetProperty(propName, Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            If pi IsNot Nothing Then Return pi
            t = t.BaseType
        End While
        Return Nothing
    End Function

    Public Function GetPropertyType(ByVal propName As String) As Type
        Dim t As Type = NetType
        If t IsNot Nothing Then

            ' For the default user-control type, property types come from the symbol table instead
            ' of reflection: the symbol's TypeSymbol when present, otherwise the symbol itself. A
            ' symbol NetType is preferred over converting its TypeName. Both branches dereference
            ' Symbol, so such a component needs one assigned.
            If t Is ExternalObjectsHelpers.DefaultUserControlType AndAlso Symbol.TypeSymbol IsNot Nothing Then
                Dim propSymbol As VBSymbol = Symbol.TypeSymbol.Symbols(propName)
                If propSymbol IsNot Nothing Then
                    If propSymbol.NetType IsNot Nothing Then
                        Return propSymbol.NetType
                    Else
                        Return ConvertTypeNameToNetType(propSymbol.TypeName, Nothing, False)
                    End If
                End If
            ElseIf t Is ExternalObjectsHelpers.DefaultUserControlType AndAlso Symbol.TypeSymbol Is Nothing Then
                Dim propSymbol As VBSymbol = Symbol.Symbols(propName)
                If propSymbol IsNot Nothing Then
                    If propSymbol.NetType IsNot Nothing Then
                        Return propSymbol.NetType
                    Else
                        Return ConvertTypeNameToNetType(propSymbol.TypeName, Nothing, False)
                    End If
                End If
            End If

            ' Reflection fallback, also reached by a user control whose symbols lack the property.
            Dim pi As Reflection.PropertyInfo = GetPropertyInfo(propName)
            If pi IsNot Nothing Then Return pi.PropertyType
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the stored value converted with CType, or defaultValue when the key is absent. T is
    ''' inferred from defaultValue, so callers pass 0.0F to get a Single or "0" to get a String.
    ''' </summary>
    Public Function GetPropertyValue(Of T)(ByVal propName As String, ByVal defaultValue As T) As T
        Dim o As Object = Nothing
        If Properties.TryGetValue(propName, o) Then
            Return CType(o, T)
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>
    ''' Returns Me for a component without a container; otherwise Parent already yields the
    ''' outermost container, so the loop runs at most once.
    ''' </summary>
    Public Function GetTopmostContainer() As VBComponent
        Dim result As VBComponent = Me
        While result.Parent IsNot Nothing
            result = result.Parent
        End While
        Return result
    End Function

    Public Function IsDataSourceClass() As Boolean
        'Checks if this is a data-source class (that can raise a DataSource_DataChanged event).
        Return (GetPropertyValue("DataSourceBehavior", "0") = "1")
    End Function

    Public Function IsLineControl() As Boolean
        Return IsAnyOf(TypeName, "VB.Line")
    End Function

    'Returns True if this VBComponent is a push-button-like control (used to render a push button or a check button)
    Public Function IsPushButtonControl() As Boolean
        ' Any type implementing IButtonControl qualifies. A user control qualifies only when its
        ' project item reports RendersAsPushButtonControl, any other type returns False, and so
        ' does a Nothing NetType.
        If NetType IsNot Nothing AndAlso Types.IButtonControl.IsAssignableFrom(NetType) Then Return True
        If NetType IsNot Nothing Then
            If NetType IsNot Types.VB6UserControl OrElse Symbol Is Nothing OrElse
                Symbol.TypeSymbol Is Nothing OrElse Symbol.TypeSymbol.GetProjectItem Is Nothing OrElse
                Not Symbol.TypeSymbol.GetProjectItem.RendersAsPushButtonControl Then
                Return False
            End If
        End If
        Return NetType IsNot Nothing
    End Function

    Public Function IsSimpleBoundClass() As Boolean
        'Checks if this is a simple-bound class (that can raise a ValueChanged_*** event).
        Return (GetPropertyValue("DataBindingBehavior", "0") = "1")
    End Function

    ''' <summary>
    ''' Each child is moved into Parent's Components and given this component's Container. It is
    ''' then offset by this component's Left and Top so it keeps its place in the outer coordinate
    ''' space. For example, a frame at Left 100 holding a child at Left 20 leaves that child at Left
    ''' 120. Lines shift all four endpoints instead, and moved children are also added to the
    ''' project item's ForemostComponents.
    ''' </summary>
    Public Sub MoveChildComponentsToContainer()
        Dim pi As VBProjectItem = Nothing
        ' Any failure while resolving the project item leaves pi Nothing, which only skips the
        ' ForemostComponents step.
        Try
            If Parent IsNot Nothing Then pi = Parent.Symbol.GetProjectItem
        Catch
        End Try

        Dim dx As Single = GetPropertyValue("Left", 0.0F)
        Dim dy As Single = GetPropertyValue("Top", 0.0F)
        ' Walking backwards keeps RemoveAt from skipping entries; as a result, children are
        ' appended to Parent in reverse order.
        For i As Int32 = Components.Count - 1 To 0 Step -1
            Dim x As VBComponent = Components(i)
            Components.RemoveAt(i)
            Parent.Components.Add(x)
            x.Container = Container

            If x.TypeName <> "VB.Line" Then
                x.SetProperty("Left", x.GetPropertyValue("Left", 0.0F) + dx)
                x.SetProperty("Top", x.GetPropertyValue("Top", 0.0F) + dy)
            Else
                x.SetProperty("X1", x.GetPropertyValue("X1", 0.0F) + dx)
                x.SetProperty("Y1", x.GetPropertyValue("Y1", 0.0F) + dy)
                x.SetProperty("X2", x.GetPropertyValue("X2", 0.0F) + dx)
                x.SetProperty("Y2", x.GetPropertyValue("Y2", 0.0F) + dy)
            End If

            If pi IsNot Nothing Then pi.ForemostComponents.Add(x)
        Next
    End Sub

    ''' <summary>
    ''' True only for a writable public property not marked DesignerSerializationVisibility.Hidden;
    ''' a missing attribute counts as visible.
    ''' </summary>
    Public Function MustSerializeProperty(ByVal propName As String) As Boolean
        Dim pi As Reflection.PropertyInfo = NetType.GetProperty(propName)
        If pi Is Nothing OrElse Not pi.CanWrite Then Return False
        Dim dsva As DesignerSerializationVisibilityAttribute = pi.GetCustomAttribute(Of DesignerSerializationVisibilityAttribute)()
        Return dsva Is Nothing OrElse dsva.Visibility <> DesignerSerializationVisibility.Hidden
    End Function

    Public Sub RemoveProperties(ByVal propList As IEnumerable)
        For Each x As String In propList
            RemoveProperty(x)
        Next
    End Sub

    Public Function RemoveProperty(ByVal propName As String) As Boolean
        If Properties.ContainsKey(propName) Then
            Properties.Remove(propName)
            Return True
        End If
        Return False
    End Function

    Public Sub RenameProperty(ByVal oldName As String, ByVal newName As String)
        If Properties.ContainsKey(oldName) Then
            ' The value is re-added under the new key before the old key is removed.
            Properties.Add(newName, Properties(oldName))
            Properties.Remove(oldName)
        End If
    End Sub

    Public Sub SetProperty(ByVal name As String, ByVal newValue As Object)
        ' Removing first keeps a single entry per name.
        If Properties.ContainsKey(name) Then Properties.Remove(name)
        Properties.Add(name, newValue)
    End Sub

    Public ReadOnly Property ExposesEvents() As Boolean
        Get
            If NetType Is Nothing Then Return False
            Dim ei As Reflection.EventInfo() = NetType.GetEvents()
            Return (ei IsNot Nothing AndAlso ei.Length > 0)
        End Get
    End Property

    'Returns the index of this component if it is a VB6 control array.
    Public ReadOnly Property Index() As Int32
        Get
            ' -1 marks a component outside any control array; NetName and NameAndIndex test this
            ' value.
            Return GetPropertyValue("Index", -1)
        End Get
    End Property

    Public ReadOnly Property IsControl() As Boolean
        Get
            Return Types.Control.IsAssignableFrom(NetType)
        End Get
    End Property

    'Returns true if this component is a menu item created via the menu editor.
    Public ReadOnly Property IsMenuItem() As Boolean
        Get
            Return TypeName = "VB.Menu"
        End Get
    End Property

    Public ReadOnly Property IsPersistable() As Boolean
        Get
            Return (GetPropertyValue("Persistable", "0") = "1")
        End Get
    End Property

    Public ReadOnly Property NameAndIndex() As String
        Get
            Return If(Me.Index >= 0, FormatCode("§0(§1)", Name, Index), Name)
        End Get
    End Property

    'Returns the name of this component in the .NET object hierarchy.
    Public ReadOnly Property NetName() As String
        Get
            ' Control-array members take the VB6 name plus a three-digit index, so Text1 with
            ' Index 7 becomes "Text1_007". Other components use the symbol's NetName when there is
            ' a symbol, adding "_Placeholder" for placeholder types. Either result is then passed
            ' through RenameIfReserved and RenameIfTypeName.
            Dim result As String = Name
            If Me.Index <> -1 Then
                result &= String.Format("_{0:000}", Me.Index)
            ElseIf Symbol IsNot Nothing Then
                result = Symbol.NetName
                If NetType Is Types.VB6Placeholder Then result &= "_Placeholder"
            End If
            Return RenameIfTypeName(RenameIfReserved(result, False), False)
        End Get
    End Property

    'Returns the name of this component's control type in the .NET object hierarchy.
    Public Property NetTypeName() As String
        Get
            ' Precedence is the explicit override, then the full .NET type name, then the VB6
            ' TypeName.
            If _netTypeName IsNot Nothing Then Return _netTypeName
            If NetType IsNot Nothing Then Return NetType.FullName
            Return TypeName
        End Get
        Set(ByVal value As String)
            _netTypeName = value
        End Set
    End Property

    Public Property NetWrapperType As Type
        Get
            If _netWrapperType IsNot Nothing Then Return _netWrapperType
            Return NetType
        End Get
        Set(value As Type)
            _netWrapperType = value
        End Set
    End Property

    Public ReadOnly Property Parent() As VBComponent
        Get
            ' Climbs Container links to the outermost component. A direct child's Parent equals
            ' its Container, and a component without a Container has no Parent.
            Dim vbc As VBComponent = Container
            While vbc IsNot Nothing AndAlso vbc.Container IsNot Nothing
                vbc = vbc.Container
            End While
            Return vbc
        End Get
    End Property

    Public ReadOnly Property RequiresBeginInit As Boolean
        Get
            Return Types.ISupportInitialize.IsAssignableFrom(NetType)
        End Get
    End Property

    Public ReadOnly Property RequiresSuspendLayout() As Boolean
        Get
            ' Any component with children needs it, except menu items.
            Return (Components.Count > 0) AndAlso (Not Me.IsMenuItem)
        End Get
    End Property

End Class
