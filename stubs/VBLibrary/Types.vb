' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' Interfaces, helper types and generic containers that the engine names by type.
Option Strict On

Imports System.Linq
Imports System.Linq.Expressions
Imports System.Reflection

Namespace VBLibrary

    Public Interface IVB6BoundControl : End Interface
    Public Interface IVB6Component : End Interface
    Public Interface IVB6ComponentContainer : End Interface
    Public Interface IVB6DataEnvironment : End Interface
    Public Interface IVB6DataEnvironmentInstance
        Function GetDataEnvironment() As IVB6DataEnvironment
    End Interface
    Public Interface IVB6DataSource : End Interface
    Public Interface IVB6DataSourceClass : End Interface
    ''' <summary>A converted UDT that Get # and Put # read and write field by field at the current position.</summary>
    Public Interface IVB6FileGetPut
        Function Read(fileNumber As Integer, recordNumber As Long, arrayIsDynamic As Boolean, stringIsFixedLength As Boolean) As Object
        Sub Write(fileNumber As Integer, recordNumber As Long, arrayIsDynamic As Boolean, stringIsFixedLength As Boolean)
    End Interface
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
    Public Class VB6Config
        ''' <summary>Whether a converted class's finalizer swallows the exceptions of its Class_Terminate code.</summary>
        Public Shared Property IgnoreExceptionsInFinalizers As Boolean = True
    End Class

    Public Class VB6DataMembers : End Class
    Public Class VB6Helpers
        Public Shared Function ToOleColor(value As Color) As Integer
            Return ToOleColor6(value)
        End Function
    End Class

    Public Class VB6ObjectConstruct : End Class
    Public Class VB6ObsoleteMethods : End Class
    Public Class VB6PropertyBag : End Class
    Public Class VB6UnsupportedControlArray : End Class
    Public Class VB6Var : End Class
    Public Class VB6VBControlExtender : End Class

    Public Class VB6Array(Of T) : End Class
    Public Class VB6ArrayNew(Of T) : End Class
    ''' <summary>
    ''' A VB6 control array: its controls by Index, which each takes from its name (Name_003 is Index 3).
    ''' An event of a control calls the procedure Name_Event of the form or user control that holds it,
    ''' with the control's Index before the event's arguments.
    ''' </summary>
    Public Class VB6ControlArray(Of T As {ComponentModel.Component, New})
        Implements IEnumerable(Of T)

        Private ReadOnly _controls As New SortedDictionary(Of Short, T)
        Private _name As String = ""

        Public Sub New(ParamArray controls As T())
            For Each ctl As T In controls
                Add(ctl)
            Next
        End Sub

        Private Sub Add(ctl As T)
            Dim name As String = ControlName(ctl)
            Dim cut As Integer = name.LastIndexOf("_"c)
            Dim index As Short = Short.Parse(name.Substring(cut + 1))
            _name = name.Substring(0, cut)
            _controls(index) = ctl
            Dim container As Object = ContainerOf(ctl)
            For Each ev As EventInfo In GetType(T).GetEvents()
                Dim params = ev.EventHandlerType.GetMethod("Invoke").GetParameters().Select(Function(p) Expression.Parameter(p.ParameterType, p.Name)).ToArray()
                Dim proc As MethodInfo = container.GetType().GetMethod(_name & "_" & ev.Name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)
                If proc Is Nothing OrElse proc.GetParameters().Length <> params.Length + 1 Then Continue For
                Dim body = Expression.Call(Expression.Constant(container), proc, {CType(Expression.Constant(index), Expression)}.Concat(params))
                ev.AddEventHandler(ctl, Expression.Lambda(ev.EventHandlerType, body, params).Compile())
            Next
        End Sub

        Private Shared Function ControlName(ctl As T) As String
            Return If(TryCast(ctl, ToolStripItem)?.Name, DirectCast(CObj(ctl), Control).Name)
        End Function

        ''' <summary>The form or user control of a control; for a menu item, the form of its menu bar.</summary>
        Private Shared Function ContainerOf(ctl As T) As Object
            Dim item = TryCast(ctl, ToolStripItem)
            While item IsNot Nothing AndAlso TypeOf item.Owner Is ToolStripDropDown
                item = DirectCast(item.Owner, ToolStripDropDown).OwnerItem
            End While
            Return If(item IsNot Nothing, item.Owner.FindForm(), DirectCast(CObj(ctl), Control).GetContainerControl())
        End Function

        Default Public ReadOnly Property Item(index As Short) As T
            Get
                Return _controls(index)
            End Get
        End Property

        Public ReadOnly Property Count As Short
            Get
                Return CShort(_controls.Count)
            End Get
        End Property

        Public ReadOnly Property LBound As Short
            Get
                Return _controls.Keys.First()
            End Get
        End Property

        Public ReadOnly Property UBound As Short
            Get
                Return _controls.Keys.Last()
            End Get
        End Property

        ''' <summary>A new control with its Index beside the first one, with the same text and bounds; a new control is hidden, as in VB6.</summary>
        Public Sub Load(index As Short)
            Dim first As T = Item(LBound), ctl As New T(), name As String = GetNetControlName(String.Format("{0}({1})", _name, index))
            Dim control = TryCast(ctl, Control), firstItem = TryCast(first, ToolStripItem)
            If control IsNot Nothing Then
                control.Name = name
                control.Bounds = DirectCast(CObj(first), Control).Bounds
                control.Text = DirectCast(CObj(first), Control).Text
                control.Visible = False
                DirectCast(CObj(first), Control).Parent.Controls.Add(control)
            Else
                Dim item = DirectCast(CObj(ctl), ToolStripItem)
                item.Name = name
                item.Text = firstItem.Text
                firstItem.Owner.Items.Insert(firstItem.Owner.Items.IndexOf(firstItem) + _controls.Count, item)
            End If
            Add(ctl)
            Hook(ctl)
        End Sub

        Public Sub Unload(index As Short)
            _controls(index).Dispose()
            _controls.Remove(index)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _controls.Values.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace VBLibrary.Events

    ''' <summary>
    ''' Base of the event dispatchers. Dispatch calls a handler with an event's arguments, the
    ''' control-array index first when index is 0 or more; a generated dispatcher overrides it with
    ''' typed calls. A dispatcher whose EventHandler is attached to an event passes it on, through
    ''' Interceptor, to its Handler and Index.
    ''' </summary>
    Public MustInherit Class VB6EventDispatcherBase
        Public Property Handler As [Delegate]
        Public Property Index As Short = -1

        Protected ReadOnly Property Interceptor As VB6EventDispatcherBase
            Get
                Return Me
            End Get
        End Property

        Public Sub DispatchEvent(args As Object())
            Dispatch(Handler, Index, args)
        End Sub

        Public Overridable Sub Dispatch(handler As [Delegate], index As Short, ParamArray args As Object())
            handler.DynamicInvoke(If(index < 0, args, {CObj(index)}.Concat(args).ToArray()))
        End Sub
    End Class
    Public Class VB6EventDispatcher : Inherits VB6EventDispatcherBase : End Class
    Public Delegate Sub VB6EventHandler()

End Namespace
