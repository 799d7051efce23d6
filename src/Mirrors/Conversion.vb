' Mirrors VBA.Conversion as shared functions. The parameter and return types record the VB6 types,
' and each VB6TranslateAttribute names the call that replaces it. Several names change across the
' mapping because VB6 integer widths differ from .NET: CInt returns Int16 and maps to CShort, CLng
' returns Int32 and maps to CInt, and CCur returns Decimal and maps to CDec. StandardModule lets
' callers use the functions unqualified. Each body returns a fixed default and no member keeps
' state.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA.Conversion")>
        Public Class Conversion
            ''' <summary>
            ''' Array and Error are the only members here whose attribute sets no
            ''' SuppressTypeConversion; ParamArray lets Array take any number of arguments,
            ''' including none.
            ''' </summary>
            <VB6TranslateAttribute("Array6")>
            Public Shared Function Array(ByVal ParamArray args() As Object) As Object()
                Return Nothing
            End Function
            <VB6TranslateAttribute("CBool", SuppressTypeConversion:="0")>
            Public Shared Function [CBool](ByVal expression As Double) As Boolean
                Return False
            End Function
            <VB6TranslateAttribute("CByte", SuppressTypeConversion:="0")>
            Public Shared Function [CByte](ByVal expression As Double) As Byte
                Return 0
            End Function
            ''' <summary>
            ''' VB.NET has no Currency type, so CCur returns Decimal and shares the CDec target with
            ''' CDec below; if that target changes, both entries must change together.
            ''' </summary>
            <VB6TranslateAttribute("CDec", SuppressTypeConversion:="0")>
            Public Shared Function CCur(ByVal expression As Double) As Decimal
                Return 0D
            End Function
            <VB6TranslateAttribute("CDate6", SuppressTypeConversion:="0")>
            Public Shared Function [CDate](ByVal expression As Date) As Date
                Return #12/30/1899#
            End Function
            <VB6TranslateAttribute("CDbl", SuppressTypeConversion:="0")>
            Public Shared Function [CDbl](ByVal expression As Double) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("CDec", SuppressTypeConversion:="0")>
            Public Shared Function [CDec](ByVal expression As Double) As Decimal
                Return 0D
            End Function
            ''' <summary>
            ''' VB6 Integer is 16 bits, hence Int16 and CShort; for example, 40000 exceeds the Int16
            ''' maximum of 32767 and overflows either way.
            ''' </summary>
            <VB6TranslateAttribute("CShort", SuppressTypeConversion:="0")>
            Public Shared Function [CInt](ByVal expression As Double) As Int16
                Return 0
            End Function
            ''' <summary>
            ''' VB6 Long is 32 bits, which is .NET Integer, so CLng maps to CInt.
            ''' </summary>
            <VB6TranslateAttribute("CInt", SuppressTypeConversion:="0")>
            Public Shared Function [CLng](ByVal expression As Double) As Int32
                Return 0
            End Function
            <VB6TranslateAttribute("CSng", SuppressTypeConversion:="0")>
            Public Shared Function [CSng](ByVal expression As Double) As Single
                Return 0
            End Function
            <VB6TranslateAttribute("CStr", SuppressTypeConversion:="0")>
            Public Shared Function [CStr](ByVal expression As String) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' CVar maps to CObj, and it is the only conversion here that also sets
            ''' SuppressDefaultMemberConversion.
            ''' </summary>
            <VB6TranslateAttribute("CObj", SuppressTypeConversion:="0", SuppressDefaultMemberConversion:="0")>
            Public Shared Function CVar(ByVal expression As Object) As Object
                Return Nothing
            End Function
            ''' <summary>
            ''' CVDate takes a String, while CDate takes a Date; both translate to CDate6.
            ''' </summary>
            <VB6TranslateAttribute("CDate6", SuppressTypeConversion:="0")>
            Public Shared Function CVDate(ByVal expression As String) As Date
                Return #12/30/1899#
            End Function
            <VB6TranslateAttribute("CVErr6", SuppressTypeConversion:="0")>
            Public Shared Function CVErr(ByVal expression As String) As Object
                Return Nothing
            End Function
            ''' <summary>
            ''' The error number is optional with 0 as its default; the target ErrorToString differs
            ''' from the VB6 name.
            ''' </summary>
            <VB6TranslateAttribute("ErrorToString")>
            Public Shared Function [Error](Optional ByVal expression As Int32 = 0) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("Fix", SuppressTypeConversion:="0")>
            Public Shared Function Fix(ByVal expression As String) As Int32
                Return 0
            End Function
            ''' <summary>
            ''' Hex, Oct and Str are the only members here marked SupportsNull, and each takes and
            ''' returns String.
            ''' </summary>
            <VB6TranslateAttribute("Hex", SupportsNull:=True, SuppressTypeConversion:="0")>
            Public Shared Function Hex(ByVal expression As String) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("Int", SuppressTypeConversion:="0")>
            Public Shared Function Int(ByVal expression As Double) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("Oct", SupportsNull:=True, SuppressTypeConversion:="0")>
            Public Shared Function Oct(ByVal expression As String) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("Str6", SupportsNull:=True, SuppressTypeConversion:="0")>
            Public Shared Function [Str](ByVal expression As String) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("Val", SuppressTypeConversion:="0")>
            Public Shared Function Val(ByVal expression As Double) As Double
                Return 0
            End Function

        End Class
    End Class
End Namespace
