''' <summary>
''' Splits a project item's text into statements and declarations.
''' </summary>
Friend Class FileParser
    Private ReadOnly _item As VBProjectItem

    Public Sub New(item As VBProjectItem)
        _item = item
    End Sub

    Public Sub Parse()
    End Sub
End Class
