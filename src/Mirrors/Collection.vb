' Describes the VB6 VBA.Collection object as a .NET class: the class attributes give its VB6 name,
' Item as its default member, and Collection as the translated name. Add and Remove each appear
' twice. The underscore-named version takes Object arguments and carries its own translate name,
' while the String-typed version carries none. No member keeps state.
Imports System.Runtime.InteropServices
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <VB6ObjectAttribute("VBA.Collection", DefaultMember:="Item")>
        <VB6TranslateAttribute("Collection")>
        Public Class Collection
            <VB6TranslateAttribute("Add")>
            Public Sub _Add_Object(ByVal item As Object, Optional ByVal key As String = "", Optional ByVal before As Object = Nothing, Optional ByVal after As Object = Nothing)
            End Sub
            ''' <summary>
            ''' DispId -4 is the standard COM dispatch identifier for the enumerator member, which
            ''' is how For Each reaches _NewEnum; its translate name is GetEnumerator.
            ''' </summary>
            <DispId(-4)>
            <VB6TranslateAttribute("GetEnumerator")>
            Public Function _NewEnum() As Object
                Return Nothing
            End Function
            <VB6TranslateAttribute("Remove")>
            Public Sub _Remove_Object(ByVal index As Object)
            End Sub
            Public Sub Add(ByVal Item As Object, Optional ByVal key As String = "", Optional ByVal before As String = Nothing, Optional ByVal after As String = Nothing)
            End Sub
            Public Sub Remove(ByVal index As String)
            End Sub
            ''' <summary>
            ''' Default makes index syntax such as c(k) bind to this property for any Object index,
            ''' while the String-typed Item below needs its name written out.
            ''' </summary>
            <VB6TranslateAttribute("")>
            Default Public ReadOnly Property _Item_Object(ByVal index As Object) As Object
                Get
                    Return Nothing
                End Get
            End Property
            Public ReadOnly Property Count() As Integer
                Get
                    Return 0
                End Get
            End Property
            Public ReadOnly Property Item(ByVal index As String) As Object
                Get
                    Return Nothing
                End Get
            End Property
        End Class
    End Class
End Namespace
