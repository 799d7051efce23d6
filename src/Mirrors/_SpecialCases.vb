' Extra signatures for VB6 functions whose arguments can arrive with types the main mirrors in
' Interaction, Strings and FileSystem do not declare. The additions are Object forms of
' AppActivate, Choose, CurDir and String, ten IIf overloads named after VB6 types, forms of InStr
' and InStrB with and without a start, a Sub form of Seek, a Line entry, and _Len_UDT. Most of
' these reuse a target already named elsewhere, such as AppActivate6, CurDir6, FileSeek6, InStrB6
' and Len6, so a target renamed there must be renamed here too. _Choose_Object is the only member
' in these files whose body calls another method.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA._SpecialCases")>
        Public Class _SpecialCases
            ''' <summary>
            ''' Same AppActivate6 target as Interaction.AppActivate, but the title is Object rather
            ''' than String.
            ''' </summary>
            <VB6TranslateAttribute("AppActivate6")>
            Public Shared Sub _AppActivate_Object(ByVal Title As Object, Optional ByVal Wait As Boolean = False)
            End Sub
            <VB6TranslateAttribute("Choose")>
            Public Shared Function _Choose_Object(ByVal index As Object, ByVal ParamArray choice() As Object) As Object
                ' CInt rounds an Object index to the nearest even integer at halves, so 2.5 gives
                ' 2 and 3.5 gives 4; Nothing gives 0. The converted index is then passed with the
                ' choice array to Functions.Choose(Of Object).
                Return Functions.Choose(Of Object)(CInt(index), choice)
            End Function

            <VB6TranslateAttribute("CurDir6")>
            Public Shared Function _CurDir_Object(Optional ByVal Drive As Object = Nothing) As Object
                Return Nothing
            End Function
            ''' <summary>
            ''' Each IIf overload is named after a VB6 type and uses its .NET width: Currency is
            ''' Decimal, Integer is Int16, Long is Int32 and Variant is Object. All of them
            ''' translate to IIf, not to the If used by Interaction.
            ''' </summary>
            <VB6TranslateAttribute("IIf")>
            Public Shared Function _IIf_Boolean(ByVal Expression As Boolean, ByVal TruePart As Boolean, ByVal FalsePart As Boolean) As Boolean
                Return False
            End Function
            <VB6TranslateAttribute("IIf")>
            Public Shared Function _IIf_Byte(ByVal Expression As Boolean, ByVal TruePart As Byte, ByVal FalsePart As Byte) As Byte
                Return 0
            End Function
            <VB6TranslateAttribute("IIf")>
            Public Shared Function _IIf_Currency(ByVal Expression As Boolean, ByVal TruePart As Decimal, ByVal FalsePart As Decimal) As Decimal
                Return 0D
            End Function
            <VB6TranslateAttribute("IIf")>
            Public Shared Function _IIf_Date(ByVal Expression As Boolean, ByVal TruePart As Date, ByVal FalsePart As Date) As Date
                Return Nothing
            End Function
            <VB6TranslateAttribute("IIf")>
            Public Shared Function _IIf_Double(ByVal Expression As Boolean, ByVal TruePart As Double, ByVal FalsePart As Double) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("IIf")>
            Public Shared Function _IIf_Integer(ByVal Expression As Boolean, ByVal TruePart As Int16, ByVal FalsePart As Int16) As Int16
                Return 0
            End Function
            <VB6TranslateAttribute("IIf")>
            Public Shared Function _IIf_Long(ByVal Expression As Boolean, ByVal TruePart As Int32, ByVal FalsePart As Int32) As Int32
                Return 0
            End Function
            <VB6TranslateAttribute("IIf")>
            Public Shared Function _IIf_Single(ByVal Expression As Boolean, ByVal TruePart As Single, ByVal FalsePart As Single) As Single
                Return 0
            End Function
            <VB6TranslateAttribute("IIf")>
            Public Shared Function _IIf_String(ByVal Expression As Boolean, ByVal TruePart As String, ByVal FalsePart As String) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("IIf")>
            Public Shared Function _IIf_Variant(ByVal Expression As Boolean, ByVal TruePart As Object, ByVal FalsePart As Object) As Object
                Return Nothing
            End Function

            ''' <summary>
            ''' _InStr_1 takes an Integer start and _InStr_2 omits it; together they give concrete
            ''' shapes for Strings.InStr, whose parameters are all optional.
            ''' </summary>
            <VB6TranslateAttribute("InStr")>
            Public Shared Function _InStr_1(ByVal Start As Integer, ByVal String1 As String, ByVal String2 As String, Optional ByVal [Compare] As VbCompareMethod = VbCompareMethod.vbBinaryCompare) As Integer
                Return 0
            End Function

            <VB6TranslateAttribute("InStr")>
            Public Shared Function _InStr_2(ByVal String1 As String, ByVal String2 As String, Optional ByVal [Compare] As VbCompareMethod = VbCompareMethod.vbBinaryCompare) As Integer
                Return 0
            End Function

            ''' <summary>
            ''' Options comes first as VBLibrary.VBRUN.GraphicsOptions, followed by two coordinate
            ''' pairs as Single and an optional Object color.
            ''' </summary>
            <VB6TranslateAttribute("Line")>
            Public Shared Sub _Line_6(ByVal options As VBLibrary.VBRUN.GraphicsOptions, ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, Optional ByVal color As Object = Nothing)
            End Sub
            ''' <summary>
            ''' The Sub form takes a position to set; FileSystem.Seek, with the same FileSeek6
            ''' target, is the function that reads it.
            ''' </summary>
            <VB6TranslateAttribute("FileSeek6")>
            Public Shared Sub _Seek_Sub(ByVal fileNumber As Int32, ByVal position As Int32)
            End Sub
            ''' <summary>
            ''' Maps to plain String, whereas Strings.[String] with a String character maps to
            ''' String6.
            ''' </summary>
            <VB6TranslateAttribute("String")>
            Public Shared Function _String_Object(ByVal Number As Integer, ByVal Character As Object) As String
                Return Nothing
            End Function

            ''' <summary>
            ''' These two mirror the InStr pair above but translate to InStrB6, the target of
            ''' Strings.InStrB.
            ''' </summary>
            <VB6TranslateAttribute("InStrB6")>
            Public Shared Function _InStrB_1(ByVal Start As Integer, ByVal String1 As String, ByVal String2 As String, Optional ByVal [Compare] As VbCompareMethod = VbCompareMethod.vbBinaryCompare) As Integer
                Return 0
            End Function

            <VB6TranslateAttribute("InStrB6")>
            Public Shared Function _InStrB_2(ByVal String1 As String, ByVal String2 As String, Optional ByVal [Compare] As VbCompareMethod = VbCompareMethod.vbBinaryCompare) As Integer
                Return 0
            End Function
            ''' <summary>
            ''' Takes Object and maps to Len6, the same target as Strings.Len, which takes a String.
            ''' </summary>
            <VB6TranslateAttribute("Len6")>
            Public Shared Function _Len_UDT(ByVal udt As Object) As Integer
                Return 0
            End Function

        End Class
    End Class
End Namespace
