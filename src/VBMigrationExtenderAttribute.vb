''' <summary>
''' Class-only attribute holding a name, description and enabled flag fixed at construction, plus a
''' priority that stays writable after construction. The two-argument constructor passes True for
''' enabled to the three-argument one, so both store their values the same way.
''' </summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class VBMigrationExtenderAttribute : Inherits Attribute

    Private ReadOnly _description As String
    Private ReadOnly _enabled As Boolean
    Private ReadOnly _name As String
    ''' <summary>
    ''' Priority is 5 unless set as a named argument on the attribute.
    ''' </summary>
    Private _priority As Int32 = 5

    Public Sub New(ByVal name As String, ByVal description As String)
        Me.New(name, description, True)
    End Sub

    ''' <summary>
    ''' No checks are made, so a null or empty name or description is stored and returned unchanged.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal description As String, ByVal enabled As Boolean)
        MyBase.New()
        _name = name
        _description = description
        _enabled = enabled
    End Sub

    Public ReadOnly Property Description() As String
        Get
            Return _description
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' Read-write unlike the others, which is what lets Priority be set after the constructor
    ''' arguments.
    ''' </summary>
    Public Property Priority() As Int32
        Get
            Return _priority
        End Get
        Set(ByVal value As Int32)
            _priority = value
        End Set
    End Property

End Class
