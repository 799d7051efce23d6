' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' The attributes that tie VB6 names to .NET types and members; the engine reads them by reflection.
Option Strict On

<Assembly: VBLibrary.VB6SupportLibrary(RootNamespace:="VBLibrary")>

Namespace VBLibrary

    ''' <summary>Marks an assembly whose types the engine registers.</summary>
    <AttributeUsage(AttributeTargets.Assembly)>
    Public NotInheritable Class VB6SupportLibraryAttribute
        Inherits Attribute
        Public Property RootNamespace As String = ""
        Public Property DesignTimeOnly As Boolean
    End Class

    ''' <summary>Maps a VB6 "Library.Type" name to the attributed .NET type.</summary>
    <AttributeUsage(AttributeTargets.All, Inherited:=False)>
    Public NotInheritable Class VB6ObjectAttribute
        Inherits Attribute

        Public Sub New(typeName As String)
            Me.TypeName = typeName
        End Sub

        Public ReadOnly Property TypeName As String
        Public Property AlternateName As String = ""
        Public Property MappingType As Type
        Public Property DefaultMember As String = ""
        Public Property DefaultPropertyValues As String = ""
        Public Property DependsOnAssemblies As String = ""
        Public Property DependsOnComClasses As String = ""
        Public Property IgnoreMembers As String = ""
        Public Property Priority As Integer
        Public Property TranslateEvents As String = ""
        Public Property TranslateMembers As String = ""
        Public Property TranslateProperties As String = ""
        Public Property TreatAsEnum As Boolean
        Public Property TypeLibrary As String = ""
        Public Property TypeLibraryNamespace As String = ""
    End Class

    ''' <summary>The .NET name a VB6 member or type converts to.</summary>
    <AttributeUsage(AttributeTargets.All, Inherited:=False)>
    Public NotInheritable Class VB6TranslateAttribute
        Inherits Attribute

        Public Sub New(memberName As String)
            Me.MemberName = memberName
        End Sub

        Public Sub New(memberName As String, warningID As VB6WarningID)
            Me.MemberName = memberName
            Me.WarningID = warningID
        End Sub

        Public ReadOnly Property MemberName As String
        Public ReadOnly Property WarningID As VB6WarningID
        Public Property ConstantValue As Object
        Public Property SupportsNull As Boolean
        Public Property ArgumentOrder As String = ""
        Public Property SuppressDefaultMemberConversion As String = ""
        Public Property SuppressTypeConversion As String = ""
        Public Property EnumMappingType As Type
    End Class

    <AttributeUsage(AttributeTargets.All, Inherited:=False)>
    Public NotInheritable Class VB6AnnotationAttribute
        Inherits Attribute
        Public Property ControlRef As Boolean
        Public Property GlobalClass As Boolean
        Public Property GraphicMethod As Boolean
        Public Property UseClassSuffix As Boolean
        Public Property WarningID As VB6WarningID
    End Class

    ''' <summary>Tells which control type a support class of the engine handles.</summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
    Public NotInheritable Class VB6ControlSupportAttribute
        Inherits Attribute

        Public Sub New(type As Type)
            Me.Type = type
        End Sub

        Public ReadOnly Property Type As Type
    End Class

    ''' <summary>The VB6 name of a member whose .NET name differs.</summary>
    <AttributeUsage(AttributeTargets.All)>
    Public NotInheritable Class VB6NameAttribute
        Inherits Attribute

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    ''' <summary>Marks a property whose .frm value is a binary blob in the .frx file.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class VB6BinaryPropertyAttribute
        Inherits Attribute

        Public Sub New(binaryFormat As VB6BinaryFormat)
            Me.BinaryFormat = binaryFormat
        End Sub

        Public Property BinaryFormat As VB6BinaryFormat
    End Class

    ''' <summary>
    ''' Base of the engine's control support classes; the base adds no code of its own.
    ''' </summary>
    Public MustInherit Class VB6ObjectSupportBase
        Public Overridable Function GenerateEpilogueCode(info As Object) As String
            Return String.Empty
        End Function

        Public Overridable Function GeneratePropertyCode(info As Object) As String
            Return String.Empty
        End Function

        Public Overridable Function ParseProperties(info As Object) As Object
            Return Nothing
        End Function
    End Class

End Namespace
