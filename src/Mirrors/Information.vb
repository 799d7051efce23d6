' Mirrors VBA.Information: type tests, colour helpers, TypeName and VarType, and the Erl and Err
' properties. Most functions map to 6-suffixed targets, while QBColor and RGB keep their names.
' Err is typed as the ErrObject mirror declared alongside, so its members are the ones listed in
' that class.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA.Information")>
        Public Class Information
            ''' <summary>
            ''' The return type comes from VBLibrary.VBA rather than from a mirror enum in this
            ''' partial class.
            ''' </summary>
            <VB6TranslateAttribute("IMEStatus6")>
            Public Shared Function IMEStatus() As VBLibrary.VBA.VbIMEStatus
                Return Nothing
            End Function
            <VB6TranslateAttribute("IsArray6")>
            Public Shared Function IsArray(ByVal VarName As Object) As Boolean
                Return False
            End Function
            ''' <summary>
            ''' IsDate, IsEmpty, IsNull and IsNumeric take String and set SuppressTypeConversion.
            ''' IsArray, IsError and IsMissing take Object without it, and IsObject takes Object
            ''' with it.
            ''' </summary>
            <VB6TranslateAttribute("IsDate6", SuppressTypeConversion:="0")>
            Public Shared Function IsDate(ByVal Expression As String) As Boolean
                Return False
            End Function
            <VB6TranslateAttribute("IsEmpty6", SuppressTypeConversion:="0")>
            Public Shared Function IsEmpty(ByVal Expression As String) As Boolean
                Return False
            End Function
            <VB6TranslateAttribute("IsError6")>
            Public Shared Function IsError(ByVal Expression As Object) As Boolean
                Return False
            End Function
            <VB6TranslateAttribute("IsMissing6")>
            Public Shared Function IsMissing(ByVal Expression As Object) As Boolean
                Return False
            End Function
            <VB6TranslateAttribute("IsNull6", SuppressTypeConversion:="0")>
            Public Shared Function IsNull(ByVal Expression As String) As Boolean
                Return False
            End Function
            <VB6TranslateAttribute("IsNumeric6", SuppressTypeConversion:="0")>
            Public Shared Function IsNumeric(ByVal Expression As String) As Boolean
                Return False
            End Function
            <VB6TranslateAttribute("IsObject6", SuppressTypeConversion:="0")>
            Public Shared Function IsObject(ByVal Expression As Object) As Boolean
                Return False
            End Function
            <VB6TranslateAttribute("QBColor")>
            Public Shared Function QBColor(ByVal Color As Int32) As Int32
                Return 0
            End Function
            ''' <summary>
            ''' RGB takes three Int32 components and returns one Int32; QBColor takes a single Int32
            ''' colour index.
            ''' </summary>
            <VB6TranslateAttribute("RGB")>
            Public Shared Function RGB(ByVal Red As Int32, ByVal Green As Int32, ByVal Blue As Int32) As Int32
                Return 0
            End Function
            <VB6TranslateAttribute("TypeName6")>
            Public Shared Function TypeName(ByVal VarName As Object) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' VarType returns the VbVarType mirror enum, and its body's default is vbVariant (12).
            ''' </summary>
            <VB6TranslateAttribute("VarType6", SuppressTypeConversion:="0")>
            Public Shared Function VarType(ByVal VarName As String) As VbVarType
                Return VbVarType.vbVariant
            End Function
            ''' <summary>
            ''' Erl and Err are read-only shared properties, so only reads of them are described
            ''' here.
            ''' </summary>
            <VB6TranslateAttribute("Erl")>
            Public Shared ReadOnly Property Erl() As Integer
                Get
                    Return 0
                End Get
            End Property
            <VB6TranslateAttribute("Err")>
            Public Shared ReadOnly Property Err() As ErrObject
                Get
                    Return Nothing
                End Get
            End Property

        End Class
    End Class
End Namespace
