' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' Interfaces, helper types and generic containers that the engine names by type.
Option Strict On

Namespace VBLibrary

    Public Interface IVB6BoundControl : End Interface
    Public Interface IVB6Component : End Interface
    Public Interface IVB6ComponentContainer : End Interface
    Public Interface IVB6DataEnvironment : End Interface
    Public Interface IVB6DataEnvironmentInstance : End Interface
    Public Interface IVB6DataSource : End Interface
    Public Interface IVB6DataSourceClass : End Interface
    Public Interface IVB6FileGetPut : End Interface
    Public Interface IVB6HasParentForm : End Interface
    Public Interface IVB6SimpleBoundClass : End Interface

    ''' <summary>A Variant value of converted code.</summary>
    Public Class VB6Variant
        Public Property Value As Object
    End Class

    ''' <summary>Converter of data source properties; the engine treats such properties as control names.</summary>
    Public Class DataSourceConverter : Inherits System.ComponentModel.TypeConverter : End Class

    ''' <summary>Base classes the engine walks into when it reads members.</summary>
    Public Class VB6Component : End Class
    Public Class VB6ControlWrapper : End Class

    Public Class VB6CollectionVariant : End Class
    Public Class VB6Config : End Class
    Public Class VB6DataMembers : End Class
    Public Class VB6Helpers : End Class
    Public Class VB6ObjectConstruct : End Class
    Public Class VB6ObsoleteMethods : End Class
    Public Class VB6PropertyBag : End Class
    Public Class VB6UnsupportedControlArray : End Class
    Public Class VB6Var : End Class
    Public Class VB6VBControlExtender : End Class

    Public Class VB6Array(Of T) : End Class
    Public Class VB6ArrayNew(Of T) : End Class
    Public Class VB6ControlArray(Of T) : End Class

End Namespace

Namespace VBLibrary.Events

    ''' <summary>Base of the shared event dispatchers; the engine looks for its subclasses.</summary>
    Public MustInherit Class VB6EventDispatcherBase : End Class
    Public Class VB6EventDispatcher : Inherits VB6EventDispatcherBase : End Class
    Public Delegate Sub VB6EventHandler()

End Namespace
