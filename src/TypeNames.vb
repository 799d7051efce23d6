' Holds VB type and keyword spellings as string constants, so conversion code compares and emits
' them from one place.
Option Strict On

' This class has few important constants used throughout the migration. 
Friend NotInheritable Class TypeNames
    ''' <summary>
    ''' Brackets let keyword spellings such as Boolean or Nothing serve as member names, and each
    ''' value equals its member name.
    ''' </summary>
    Public Const [Boolean] As String = "Boolean"
    Public Const [Byte] As String = "Byte"
    Public Const Currency As String = "Currency"
    Public Const [Date] As String = "Date"
    Public Const [Decimal] As String = "Decimal"
    Public Const [Double] As String = "Double"
    Public Const [False] As String = "False"
    Public Const [Integer] As String = "Integer"
    Public Const [Long] As String = "Long"
    Public Const [Me] As String = "Me"
    Public Const [Nothing] As String = "Nothing"
    Public Const [Object] As String = "Object"
    Public Const [Short] As String = "Short"
    Public Const [Single] As String = "Single"
    Public Const [String] As String = "String"
    Public Const [True] As String = "True"
    Public Const [Variant] As String = "Variant"
End Class
