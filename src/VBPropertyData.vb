''' <summary>
''' Holds the generated Get, Set and Let code and the symbols for one property, and works out
''' whether the property should be marked ReadOnly or WriteOnly from which accessors exist and are
''' public.
''' </summary>
Public Class VBPropertyData

    Sub New(ByVal symbol As VBSymbol)
        Me.Symbol = symbol
    End Sub

    Public GetCode As String = String.Empty
    Public SetCode As String = String.Empty
    Public LetCode As String = String.Empty
    Public Symbol As VBSymbol
    Public GetSymbol As VBSymbol
    Public LetSymbol As VBSymbol
    Public SetSymbol As VBSymbol
    Public RequiresGetSetMethods As Boolean

    ''' <summary>
    ''' For example, a public Get alone returns "ReadOnly ", a public Let alone returns "WriteOnly
    ''' ", and both together, or neither, return an empty string.
    ''' </summary>
    Function GetModifiersText(ByVal considerPublicProcsOnly As Boolean) As String

        ' When considerPublicProcsOnly is False, any accessor that exists counts as public, and a
        ' missing accessor never does.
        Dim GetIsPublic = If(GetSymbol IsNot Nothing, GetSymbol.IsPublic OrElse Not considerPublicProcsOnly, False)
        Dim LetIsPublic = If(LetSymbol IsNot Nothing, LetSymbol.IsPublic OrElse Not considerPublicProcsOnly, False)
        Dim SetIsPublic = If(SetSymbol IsNot Nothing, SetSymbol.IsPublic OrElse Not considerPublicProcsOnly, False)

        If GetIsPublic Then
            If Not LetIsPublic AndAlso Not SetIsPublic Then
                Return "ReadOnly "
            End If
        Else
            If LetIsPublic OrElse SetIsPublic Then
                Return "WriteOnly "
            End If
        End If

        Return String.Empty
    End Function
End Class
