' Mirrors VBA.Globals as the shared class GlobalObject, which holds file input by character count,
' IsNothing, array bounds, and the Empty and Null values. Each member maps to a 6-suffixed target.
' Input is the only member whose arguments are reordered.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA.Globals")>
        Public Class GlobalObject
            ''' <summary>
            ''' ArgumentOrder "1,0" lists source positions in target order, so Input(10, 1) becomes
            ''' FileInputString6(1, 10), with the file number first.
            ''' </summary>
            <VB6TranslateAttribute("FileInputString6", ArgumentOrder:="1,0")>
            Public Shared Function Input(ByVal numChars As Integer, ByVal filenum As Integer) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("IsNothing6")>
            Public Shared Function IsNothing(ByVal expr As Object) As Boolean
                Return False
            End Function
            ''' <summary>
            ''' LBound and UBound take the array as Object and default rank to 1, the first
            ''' dimension.
            ''' </summary>
            <VB6TranslateAttribute("LBound6")>
            Public Shared Function LBound(ByVal arr As Object, Optional ByVal rank As Integer = 1) As Integer
                Return 0
            End Function
            <VB6TranslateAttribute("UBound6")>
            Public Shared Function UBound(ByVal arr As Object, Optional ByVal rank As Integer = 1) As Integer
                Return 0
            End Function

            ''' <summary>
            ''' Empty and Null both return Nothing here but map to different targets, Empty6 and
            ''' Null6, so the translation keeps them apart.
            ''' </summary>
            <VB6TranslateAttribute("Empty6")>
            Public Shared ReadOnly Property [Empty]() As System.Object
                Get
                    Return Nothing
                End Get
            End Property

            <VB6TranslateAttribute("Null6")>
            Public Shared ReadOnly Property [Null]() As System.Object
                Get
                    Return Nothing
                End Get
            End Property

        End Class
    End Class
End Namespace
