' Mirrors the VB6 VBA.ErrObject as an instance class, not a StandardModule, because
' Information.Err returns an object of this type. Number is named as the default member, matching
' VB6 code that uses Err alone for the error number. None of its members carries a
' VB6TranslateAttribute of its own, so they keep their names under the class-level translate name
' ErrObject.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <VB6ObjectAttribute("VBA.ErrObject", DefaultMember:="Number")>
        <VB6TranslateAttribute("ErrObject")>
        Public Class ErrObject
            Public Property Description() As String
                Get
                    Return Nothing
                End Get
                Set(ByVal Value As String)
                End Set
            End Property
            Public Sub Clear()
            End Sub
            Public Property HelpContext() As Integer
                Get
                    Return 0
                End Get
                Set(ByVal Value As Integer)
                End Set
            End Property
            Public Property HelpFile() As String
                Get
                    Return Nothing
                End Get
                Set(ByVal Value As String)
                End Set
            End Property
            ''' <summary>
            ''' LastDllError has a setter here too, so assignments to it parse against this
            ''' declaration.
            ''' </summary>
            Public Property LastDllError() As Integer
                Get
                    Return 0
                End Get
                Set(ByVal Value As Integer)
                End Set
            End Property
            Public Property Number() As Integer
                Get
                    Return 0
                End Get
                Set(ByVal Value As Integer)
                End Set
            End Property
            Public Property Source() As String
                Get
                    Return Nothing
                End Get
                Set(ByVal Value As String)
                End Set
            End Property

            ''' <summary>
            ''' Raise takes the number first, followed by source, description, help file and help
            ''' context, all optional; that order is what positional VB6 calls are matched against.
            ''' </summary>
            Public Sub Raise(ByVal number As Integer, Optional ByVal source As String = Nothing, Optional ByVal description As String = Nothing, Optional ByVal helpFile As String = Nothing, Optional ByVal helpContextID As Integer = 0)

            End Sub

        End Class
    End Class
End Namespace
