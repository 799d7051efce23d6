''' <summary>
''' Holds one named resource as raw bytes with its .NET type, filling in a ResX type name for images
''' and icons and a default base64 byte-array MIME type when none is given.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Name}")>
Public Class VBResource
    Sub New(ByVal name As String, ByVal value As Byte(), ByVal type As Type, Optional ByVal resXtype As String = Nothing, Optional ByVal mimeType As String = Nothing)
        Me.Name = name
        Me.Value = value
        Me.Type = type
        ' A resXtype passed in is kept as is; a type that is neither an image nor an icon leaves
        ' ResXType as Nothing.
        If resXtype Is Nothing Then
            If Types.Image.IsAssignableFrom(type) Then
                resXtype = "System.Drawing.Bitmap, System.Drawing"
            ElseIf type Is Types.Icon Then
                resXtype = "System.Drawing.Icon, System.Drawing"
            End If
        End If
        Me.ResXType = resXtype
        Me.MimeType = If(mimeType Is Nothing, "application/x-microsoft.net.object.bytearray.base64", mimeType)
    End Sub
    Public ReadOnly MimeType As String
    Public ReadOnly Name As String
    Public ReadOnly ResXType As String
    Public ReadOnly Type As Type
    Public ReadOnly Value As Byte()

End Class
