' Mirrors VBA.Strings. Character-code functions, searching, slicing, formatting, splitting and
' joining are declared with String, Integer and the mirror enums. Most functions keep their names.
' Byte-oriented variants and a few others map to 6-suffixed targets, and the byte variants often
' carry a VB6WarningID as well. Left and Right take qualified targets. InStr, InStrB, String and
' Len have further signatures in _SpecialCases under related targets, so renaming a target here
' means checking that class too. Compare parameters default to vbBinaryCompare throughout.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA.Strings")>
        Public Class Strings
            ''' <summary>
            ''' Asc and AscW keep their names while AscB maps to AscB6; all three take a String and
            ''' return Integer.
            ''' </summary>
            <VB6TranslateAttribute("Asc")>
            Public Shared Function Asc(ByVal str As String) As Integer
                Return 0
            End Function
            <VB6TranslateAttribute("AscB6")>
            Public Shared Function AscB(ByVal str As String) As Integer
                Return 0
            End Function
            <VB6TranslateAttribute("AscW")>
            Public Shared Function AscW(ByVal str As String) As Integer
                Return 0
            End Function
            ''' <summary>
            ''' Chr is the only one of the three Chr functions marked SupportsNull; ChrB takes a
            ''' Byte code and maps to ChrB6.
            ''' </summary>
            <VB6TranslateAttribute("Chr6", SupportsNull:=True)>
            Public Shared Function Chr(ByVal CharCode As Integer) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("ChrB6")>
            Public Shared Function ChrB(ByVal CharCode As Byte) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("ChrW")>
            Public Shared Function ChrW(ByVal CharCode As Integer) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' By default Filter keeps matching entries (include True) and compares binary.
            ''' </summary>
            <VB6TranslateAttribute("Filter")>
            Public Shared Function Filter(ByVal sourceArray() As String, ByVal match As String, Optional ByVal include As Boolean = True, Optional ByVal compare As VbCompareMethod = VbCompareMethod.vbBinaryCompare) As String()
                Return Nothing
            End Function
            ''' <summary>
            ''' Format defaults firstDayOfWeek to vbMonday, unlike DatePart and Weekday in DateTime,
            ''' which default to vbSunday.
            ''' </summary>
            <VB6TranslateAttribute("Format6")>
            Public Shared Function Format(ByVal expression As String, Optional ByVal formatString As String = Nothing, Optional ByVal firstDayOfWeek As VbDayOfWeek = VbDayOfWeek.vbMonday, Optional ByVal firstWeekOfYear As VbFirstWeekOfYear = VbFirstWeekOfYear.vbFirstJan1) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' FormatCurrency takes Decimal, the type CCur maps to, while FormatNumber and
            ''' FormatPercent take Double. All three default the digit count to -1 and each
            ''' tri-state option to vbUseDefault (-2).
            ''' </summary>
            <VB6TranslateAttribute("FormatCurrency")>
            Public Shared Function FormatCurrency(ByVal expression As Decimal, Optional ByVal numDigitsAfterDecimal As Integer = -1,
             Optional ByVal includeLeadingDigit As VbTriState = VbTriState.vbUseDefault,
             Optional ByVal useParensForNegativeNumbers As VbTriState = VbTriState.vbUseDefault,
             Optional ByVal groupDigits As VbTriState = VbTriState.vbUseDefault) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("FormatDateTime")>
            Public Shared Function FormatDateTime(ByVal expression As DateTime, Optional ByVal namedFormat As VbDateTimeFormat = VbDateTimeFormat.vbGeneralDate) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("FormatNumber")>
            Public Shared Function FormatNumber(ByVal expression As Double, Optional ByVal numDigitsAfterDecimal As Integer = -1,
             Optional ByVal includeLeadingDigit As VbTriState = VbTriState.vbUseDefault,
             Optional ByVal useParensForNegativeNumbers As VbTriState = VbTriState.vbUseDefault,
             Optional ByVal groupDigits As VbTriState = VbTriState.vbUseDefault) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("FormatPercent")>
            Public Shared Function FormatPercent(ByVal expression As Double, Optional ByVal numDigitsAfterDecimal As Integer = -1,
             Optional ByVal includeLeadingDigit As VbTriState = VbTriState.vbUseDefault,
             Optional ByVal useParensForNegativeNumbers As VbTriState = VbTriState.vbUseDefault,
             Optional ByVal groupDigits As VbTriState = VbTriState.vbUseDefault) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' Every InStr parameter is optional and start is typed String. _SpecialCases._InStr_1
            ''' (Integer start) and _InStr_2 (no start) give the two concrete call shapes under the
            ''' same InStr target.
            ''' </summary>
            <VB6TranslateAttribute("InStr")>
            Public Shared Function InStr(Optional ByVal start As String = Nothing, Optional ByVal string1 As String = Nothing, Optional ByVal string2 As String = Nothing, Optional ByVal compare As VbCompareMethod = VbCompareMethod.vbBinaryCompare) As Integer
                Return 0
            End Function
            ''' <summary>
            ''' InStrB repeats InStr's shape but maps to InStrB6, as do _SpecialCases._InStrB_1 and
            ''' _InStrB_2.
            ''' </summary>
            <VB6TranslateAttribute("InStrB6")>
            Public Shared Function InStrB(Optional ByVal start As String = Nothing, Optional ByVal string1 As String = Nothing, Optional ByVal string2 As String = Nothing, Optional ByVal compare As VbCompareMethod = VbCompareMethod.vbBinaryCompare) As Integer
                Return 0
            End Function
            ''' <summary>
            ''' InStrRev requires both strings and defaults start to -1.
            ''' </summary>
            <VB6TranslateAttribute("InStrRev")>
            Public Shared Function InStrRev(ByVal stringCheck As String, ByVal stringMatch As String,
             Optional ByVal start As Integer = -1, Optional ByVal compare As VbCompareMethod = VbCompareMethod.vbBinaryCompare) As Integer
                Return 0
            End Function
            <VB6TranslateAttribute("Join")>
            Public Shared Function Join(ByVal sourceArray() As String, Optional ByVal delimiter As String = Nothing) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' LCase, LTrim, RTrim, Trim, UCase and Space keep their names and are marked
            ''' SupportsNull.
            ''' </summary>
            <VB6TranslateAttribute("LCase", SupportsNull:=True)>
            Public Shared Function LCase(ByVal str As String) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' Left and Right map to the qualified names VB.Left and VB.Right, just as Day maps to
            ''' VB.Day in DateTime.
            ''' </summary>
            <VB6TranslateAttribute("VB.Left", SupportsNull:=True)>
            Public Shared Function Left(ByVal str As String, ByVal len As Integer) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' LeftB, LenB, MidB and RightB each pair a 6-suffixed target with a VB6WarningID named
            ''' after that function.
            ''' </summary>
            <VB6TranslateAttribute("LeftB6", VB6WarningID.LeftBMayNotWork)>
            Public Shared Function LeftB(ByVal str As String, ByVal len As Integer) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' Len maps to Len6, as does _SpecialCases._Len_UDT, which takes Object.
            ''' </summary>
            <VB6TranslateAttribute("Len6")>
            Public Shared Function Len(ByVal Expression As String) As Integer
                Return 0
            End Function
            <VB6TranslateAttribute("LenB6", VB6WarningID.LenBMayNotWork)>
            Public Shared Function LenB(ByVal Expression As String) As Integer
                Return 0
            End Function
            <VB6TranslateAttribute("LTrim", SupportsNull:=True)>
            Public Shared Function LTrim(ByVal str As String) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' Mid and MidB both set SuppressDefaultMemberConversion to "0", and only Mid is marked
            ''' SupportsNull; Length is optional with 0 as its default.
            ''' </summary>
            <VB6TranslateAttribute("Mid", SupportsNull:=True, SuppressDefaultMemberConversion:="0")>
            Public Shared Function Mid(ByVal str As String, ByVal Start As Integer, Optional ByVal Length As Integer = 0) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("MidB6", VB6WarningID.MidBMayNotWork, SuppressDefaultMemberConversion:="0")>
            Public Shared Function MidB(ByVal str As String, ByVal Start As Integer, Optional ByVal Length As Integer = 0) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("MonthName")>
            Public Shared Function MonthName(ByVal month As Integer, Optional ByVal abbreviate As Boolean = False) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' Replace defaults start to 1 and count to -1, which replaces every match.
            ''' </summary>
            <VB6TranslateAttribute("Replace")>
            Public Shared Function Replace(ByVal expression As String, ByVal find As String, ByVal replaceStr As String, Optional ByVal start As Integer = 1, Optional ByVal count As Integer = -1, Optional ByVal compare As VbCompareMethod = VbCompareMethod.vbBinaryCompare) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("VB.Right", SupportsNull:=True)>
            Public Shared Function Right(ByVal str As String, ByVal len As Integer) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("RightB6", VB6WarningID.RightBMayNotWork)>
            Public Shared Function RightB(ByVal str As String, ByVal len As Integer) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("RTrim", SupportsNull:=True)>
            Public Shared Function [RTrim](ByVal str As String) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("Space", SupportsNull:=True)>
            Public Shared Function Space(ByVal spaces As Integer) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' Limit defaults to -1 and Delimiter to Nothing; the result is a String array.
            ''' </summary>
            <VB6TranslateAttribute("Split6")>
            Public Shared Function Split(ByVal [Expression] As String, Optional ByVal [Delimiter] As String = Nothing, Optional ByVal [Limit] As Integer = -1, Optional ByVal [Compare] As VbCompareMethod = VbCompareMethod.vbBinaryCompare) As String()
                Return Nothing
            End Function
            <VB6TranslateAttribute("StrComp")>
            Public Shared Function StrComp(ByVal string1 As String, ByVal string2 As String, Optional ByVal compare As VbCompareMethod = VbCompareMethod.vbBinaryCompare) As Integer
                Return 0
            End Function
            ''' <summary>
            ''' StrConv is the only member here typed with a Microsoft.VisualBasic enum, VbStrConv,
            ''' rather than a mirror enum, and it takes and returns Object.
            ''' </summary>
            <VB6TranslateAttribute("StrConv6")>
            Public Shared Function StrConv(ByVal str As System.Object, ByVal conversion As Microsoft.VisualBasic.VbStrConv, Optional ByVal localeID As Integer = 0) As System.Object
                Return Nothing
            End Function
            ''' <summary>
            ''' String is bracketed because it is a VB type keyword. This entry maps to String6,
            ''' while _SpecialCases._String_Object, which takes an Object character, maps to plain
            ''' String.
            ''' </summary>
            <VB6TranslateAttribute("String6")>
            Public Shared Function [String](ByVal Number As Integer, ByVal Character As String) As String
                Return Nothing
            End Function

            <VB6TranslateAttribute("StrReverse")>
            Public Shared Function StrReverse(ByVal Expression As String) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("Trim", SupportsNull:=True)>
            Public Shared Function Trim(ByVal Expression As String) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("UCase", SupportsNull:=True)>
            Public Shared Function UCase(ByVal Expression As String) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' WeekdayName defaults firstDayOfWeek to vbUseSystemDayOfWeek (0), a third default
            ''' beside Format's vbMonday and DatePart's vbSunday.
            ''' </summary>
            <VB6TranslateAttribute("WeekdayName")>
            Public Shared Function WeekdayName(ByVal weekday As Integer, Optional ByVal abbreviate As Boolean = False,
             Optional ByVal firstDayOfWeek As VbDayOfWeek = VbDayOfWeek.vbUseSystemDayOfWeek) As String
                Return Nothing
            End Function

        End Class
    End Class
End Namespace
