Imports VBLibrary

Public Class VBPragmaCollection : Inherits List(Of VBPragma)

    Public Parent As VBPragmaCollection

    Public Sub New(ByVal parent As VBPragmaCollection)
        MyBase.New()
        Me.Parent = parent
    End Sub

    ''' <summary>
    ''' Matches by name alone, ignoring text and arguments.
    ''' </summary>
    Public Function Contains(ByVal pragma As VBPragma) As Boolean
        For Each x As VBPragma In Me
            If EqualStrings(x.Name, pragma.Name) Then Return True
        Next
        Return False
    End Function

    Public Function Search(ByVal name As String, ByVal ParamArray arguments() As Object) As VBPragma
        'Loop in reverse order to find macro values from closest section to call location
        Dim i As Int32 = Count - 1
        While i >= 0
            Dim p As VBPragma = Me(i) : i -= 1
            If EqualStrings(name, p.Name) AndAlso arguments.Length <= p.Arguments.Length Then
                For j As Int32 = 0 To arguments.Length - 1
                    If Not EqualStrings(p.Arguments(j), arguments(j).ToString) Then Continue While
                Next
                Return p
            End If
        End While

        'Recurse into parent collection if applicable
        Dim pragmaInfo As VBPragmaInfo = VBPragmaInfo.PragmaDictionary(name.ToLower)
        If Me.Parent IsNot Nothing AndAlso pragmaInfo.Recurse Then Return Me.Parent.Search(name, arguments)
        Return Nothing
    End Function

End Class
