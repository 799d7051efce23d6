' A StringWriter over a caller-supplied StringBuilder whose Encoding reports UTF-8 instead of the
' default UTF-16.
Imports System.Text
Imports System.IO

Friend Class UTF8StringWriter
    Inherits StringWriter

    Public Sub New(sb as StringBuilder)
        MyBase.New(sb)
    End Sub
    Public Overrides ReadOnly Property Encoding() As Encoding
        Get
            Return System.Text.Encoding.UTF8
        End Get
    End Property
End Class
