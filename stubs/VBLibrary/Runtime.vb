' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' The run-time functions that converted code calls unqualified: the "...6" names that the engine's
' VB6Translate mirrors give VB6's language functions, and the helpers its code generators write. Each
' does what its VB6 counterpart does, handing on to Microsoft.VisualBasic where that has the function.
Imports System.Linq
Imports System.Resources
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace VBLibrary

    Public Module VB6Runtime

#Region "Strings"

        ' The B functions work on the bytes of the UTF-16 string, as VB6 keeps it: each byte is taken
        ' as one char, worked on with the character function, and turned back into a string.
        Private Function ByteChars(text As String) As String
            Return New String(Encoding.Unicode.GetBytes(If(text, "")).Select(Function(b) ChrW(b)).ToArray())
        End Function

        Private Function FromByteChars(chars As String) As String
            Return ByteArrayToString6(chars.Select(Function(c) CByte(AscW(c))).ToArray())
        End Function

        Public Function AscB6(str As String) As Integer
            Return AscW(ByteChars(str))
        End Function

        Public Function ChrB6(CharCode As Byte) As String
            Return FromByteChars(ChrW(CharCode))
        End Function

        Public Function LenB6(Expression As String) As Integer
            Return 2 * Len(Expression)
        End Function

        Public Function LeftB6(str As String, len As Integer) As String
            Return FromByteChars(Left(ByteChars(str), len))
        End Function

        Public Function RightB6(str As String, len As Integer) As String
            Return FromByteChars(Right(ByteChars(str), len))
        End Function

        Public Function MidB6(str As String, Start As Integer, Optional Length As Integer = Integer.MaxValue) As String
            Return FromByteChars(Mid(ByteChars(str), Start, Length))
        End Function

        Public Function InStrB6(Start As Integer, String1 As String, String2 As String, Optional Compare As CompareMethod = CompareMethod.Binary) As Integer
            Return InStr(Start, ByteChars(String1), ByteChars(String2), Compare)
        End Function

        Public Function InStrB6(String1 As String, String2 As String, Optional Compare As CompareMethod = CompareMethod.Binary) As Integer
            Return InStrB6(1, String1, String2, Compare)
        End Function

        Public Function Chr6(CharCode As Integer) As String
            Return Chr(CharCode)
        End Function

        ''' <summary>The number of characters of a string, or the bytes a value of another type takes.</summary>
        Public Function Len6(Expression As Object) As Integer
            Return Len(Expression)
        End Function

        ''' <summary>
        ''' Format; a date with a format of VB6's own date tokens is formatted by them, where .NET
        ''' reads them otherwise (mm is the minute in .NET, the month in VB6).
        ''' </summary>
        Public Function Format6(Expression As Object, Optional Style As String = "", Optional DayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday, Optional WeekOfYear As FirstWeekOfYear = FirstWeekOfYear.Jan1) As String
            If TypeOf Expression IsNot Date OrElse Not Regex.IsMatch(Style, "[dmnhsywq]", RegexOptions.IgnoreCase) Then Return Format(Expression, Style)
            Return FormatDate(CDate(Expression), Style, DayOfWeek, WeekOfYear)
        End Function

        ' VB6 date tokens: m and mm are the month, but the minute right after an hour; n is the
        ' minute; h is a 24-hour hour unless the format has AM/PM or A/P; y alone is the day of the
        ' year, w the weekday, ww the week and q the quarter; ddddd and dddddd are the short and long date.
        Private Function FormatDate(value As Date, style As String, dayOfWeek As FirstDayOfWeek, weekOfYear As FirstWeekOfYear) As String
            Dim twelveHour = Regex.IsMatch(style, "am/pm|a/p", RegexOptions.IgnoreCase), afterHour = False
            Return Regex.Replace(style, "am/pm|a/p|""[^""]*""|\\.|([dmnhsywq])\1*|.", Function(token)
                Dim t As String = token.Value, lower As String = t.ToLowerInvariant()
                Dim wasAfterHour = afterHour
                If Char.IsLetter(t(0)) Then afterHour = lower(0) = "h"c
                Select Case lower
                    Case "am/pm", "a/p" : Return If(value.Hour < 12, t.Substring(0, t.Length \ 2), t.Substring(t.Length \ 2 + 1))
                    Case "d", "dd", "ddd", "dddd", "yy", "yyyy", "s", "ss" : Return value.ToString(If(t.Length = 1, "%" & lower, lower))
                    Case "ddddd" : Return value.ToString("d")
                    Case "dddddd" : Return value.ToString("D")
                    Case "m", "mm" : Return value.ToString(If(t.Length = 1, "%", "") & If(wasAfterHour, lower, lower.ToUpperInvariant()))
                    Case "mmm", "mmmm" : Return value.ToString(lower.ToUpperInvariant())
                    Case "n", "nn" : Return value.ToString(If(t.Length = 1, "%m", "mm"))
                    Case "h", "hh" : Return value.ToString(If(t.Length = 1, "%", "") & If(twelveHour, lower, lower.ToUpperInvariant()))
                    Case "y" : Return CStr(value.DayOfYear)
                    Case "w" : Return CStr(Weekday(value, dayOfWeek))
                    Case "ww" : Return CStr(DatePart(DateInterval.WeekOfYear, value, dayOfWeek, weekOfYear))
                    Case "q" : Return CStr((value.Month + 2) \ 3)
                    Case "/" : Return Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
                    Case ":" : Return Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
                End Select
                Return If(t.StartsWith("\") OrElse t.StartsWith(""""), t.Trim(""""c).TrimStart("\"c), t)
            End Function, RegexOptions.IgnoreCase)
        End Function

        ''' <summary>As VB6, an empty string gives an empty array.</summary>
        Public Function Split6(Expression As String, Optional Delimiter As String = " ", Optional Limit As Integer = -1, Optional Compare As CompareMethod = CompareMethod.Binary) As String()
            If String.IsNullOrEmpty(Expression) Then Return New String() {}
            Return Split(Expression, Delimiter, Limit, Compare)
        End Function

        ''' <summary>
        ''' vbFromUnicode (128) packs the ANSI bytes of a string into a string, as VB6 does; vbUnicode (64)
        ''' makes a string of ANSI bytes, given as a Byte array or packed so.
        ''' </summary>
        Public Function StrConv6(str As Object, Conversion As VbStrConv, Optional LocaleID As Integer = 0) As Object
            If Conversion = 128 Then Return ByteArrayToString6(Encoding.Default.GetBytes(CStr(str)))
            If Conversion = 64 Then Return Encoding.Default.GetString(If(TypeOf str Is String, StringToByteArray6(str), str))
            Return StrConv(CStr(str), Conversion, LocaleID)
        End Function

        ''' <summary>Character is a string, whose first char is repeated, or a character code.</summary>
        Public Function String6(Number As Integer, Character As Object) As String
            Return StrDup(Number, If(TypeOf Character Is String, Character, Chr(Character)))
        End Function

        Public Function StringToByteArray6(str As String) As Byte()
            Return Encoding.Unicode.GetBytes(If(str, ""))
        End Function

        Public Sub LSet6(ByRef Destination As String, Source As String)
            Destination = LSet(Source, Len(Destination))
        End Sub

        Public Sub RSet6(ByRef Destination As String, Source As String)
            Destination = RSet(Source, Len(Destination))
        End Sub

#End Region

#Region "Conversion and information"

        Public Const EmptyDate6 As Date = #12/30/1899#
        ''' <summary>Empty is Nothing; Null is DBNull.</summary>
        Public Const Empty6 As Object = Nothing
        Public ReadOnly Null6 As Object = DBNull.Value
        ' The defaults of optional Variant parameters: omitted, Empty and Null. A default must be a
        ' constant, so each is a string that no caller passes: its literal is interned, so "Is" finds it.
        Public Const MissingValue6 As Object = "<VB6 Missing>"
        Public Const MissingEmpty6 As Object = "<VB6 Missing Empty>"
        Public Const MissingNull6 As Object = "<VB6 Missing Null>"
        Public Const VBObjectError6 As Integer = -2147221504

        Public Function Array6(ParamArray args As Object()) As Object()
            Return args
        End Function

        ''' <summary>A number is a date serial, as in VB6; anything else converts as CDate.</summary>
        Public Function CDate6(Expression As Object) As Date
            If TypeOf Expression IsNot String AndAlso IsNumeric(Expression) Then Return Date.FromOADate(CDbl(Expression))
            Return CDate(Expression)
        End Function

        ''' <summary>A VB6 Error value is a COM error code, which ErrorWrapper carries.</summary>
        Public Function CVErr6(Expression As Object) As Object
            Return New ErrorWrapper(CInt(Expression))
        End Function

        Public Function Str6(Number As Object) As String
            Return Str(Number)
        End Function

        Public Function DateToDouble6(value As Date) As Double
            Return value.ToOADate()
        End Function

        Public Function ToOleColor6(value As Color) As Integer
            Return ColorTranslator.ToOle(value)
        End Function

        Public Function ByVal6(Of T)(value As T) As T
            Return value
        End Function

        Public Function IsArray6(VarName As Object) As Boolean
            Return IsArray(VarName)
        End Function

        Public Function IsDate6(Expression As Object) As Boolean
            Return IsDate(Expression)
        End Function

        Public Function IsEmpty6(Expression As Object) As Boolean
            Return Expression Is Nothing
        End Function

        Public Function IsError6(Expression As Object) As Boolean
            Return TypeOf Expression Is ErrorWrapper OrElse IsError(Expression)
        End Function

        Public Function IsMissing6(Expression As Object) As Boolean
            Return Expression Is MissingValue6
        End Function

        ''' <summary>Gives omitted optional parameters with an Empty or Null default that value.</summary>
        Public Sub FixOptionalParameter6(ByRef v1 As Object, Optional ByRef v2 As Object = Nothing, Optional ByRef v3 As Object = Nothing, Optional ByRef v4 As Object = Nothing,
                                         Optional ByRef v5 As Object = Nothing, Optional ByRef v6 As Object = Nothing, Optional ByRef v7 As Object = Nothing, Optional ByRef v8 As Object = Nothing)
            v1 = Fixed(v1) : v2 = Fixed(v2) : v3 = Fixed(v3) : v4 = Fixed(v4) : v5 = Fixed(v5) : v6 = Fixed(v6) : v7 = Fixed(v7) : v8 = Fixed(v8)
        End Sub

        Private Function Fixed(value As Object) As Object
            Return If(value Is MissingEmpty6, Empty6, If(value Is MissingNull6, Null6, value))
        End Function

        Public Function IsNothing6(expr As Object) As Boolean
            Return expr Is Nothing
        End Function

        Public Function IsNull6(Expression As Object) As Boolean
            Return IsDBNull(Expression)
        End Function

        Public Function IsNumeric6(Expression As Object) As Boolean
            Return IsNumeric(Expression)
        End Function

        ''' <summary>True for an object reference: not a string, array, number, date or Null.</summary>
        Public Function IsObject6(Expression As Object) As Boolean
            Return Expression IsNot Nothing AndAlso Not (TypeOf Expression Is String OrElse TypeOf Expression Is Array OrElse
                TypeOf Expression Is DBNull OrElse Expression.GetType().IsValueType)
        End Function

        Public Function IsTypeOf6(value As Object, type As Type) As Boolean
            Return type.IsInstanceOfType(value)
        End Function

        ''' <summary>The VB6 name of the type: Short is Integer, Integer is Long, Decimal is Currency.</summary>
        Public Function TypeName6(VarName As Object) As String
            Dim name As String = TypeName(VarName), suffix As String = If(name.EndsWith("()"), "()", "")
            Select Case name.Replace("()", "")
                Case "Short" : Return "Integer" & suffix
                Case "Integer" : Return "Long" & suffix
                Case "Decimal" : Return "Currency" & suffix
                Case "DBNull" : Return "Null"
            End Select
            Return name
        End Function

        ''' <summary>As VarType, but a Decimal, which converted code uses for Currency, is vbCurrency.</summary>
        Public Function VarType6(VarName As Object) As VariantType
            Dim result As VariantType = VarType(VarName)
            If (result And Not VariantType.Array) = VariantType.Decimal Then result = (result And VariantType.Array) Or VariantType.Currency
            Return result
        End Function

        Public Function IMEStatus6() As VBA.VbIMEStatus
            Return CType(If(Form.ActiveForm?.ImeMode, ImeMode.NoControl), VBA.VbIMEStatus)
        End Function

#End Region

#Region "Arrays"

        ''' <summary>
        ''' A new array with upper bounds from (lower, upper) pairs: .NET arrays start at 0, so the
        ''' lower bounds only keep their indexes valid. Elements of a structure that has an
        ''' initializing constructor (a VB6 UDT) are initialized.
        ''' </summary>
        Private Function NewArray(elementType As Type, bounds As Object()) As Array
            Dim result = Array.CreateInstance(elementType, Enumerable.Range(0, bounds.Length \ 2).Select(Function(i) CInt(bounds(2 * i + 1)) + 1).ToArray())
            InitializeElements(result)
            Return result
        End Function

        Private Sub InitializeElements(arr As Array)
            Dim ctor = arr.GetType().GetElementType().GetConstructor({GetType(Boolean)})
            If ctor Is Nothing OrElse Not ctor.DeclaringType.IsValueType Then Return
            ForEachIndex(arr, Sub(index) arr.SetValue(ctor.Invoke({True}), index))
        End Sub

        Private Sub ForEachIndex(arr As Array, action As Action(Of Integer()))
            For n = 0 To arr.Length - 1
                Dim index(arr.Rank - 1) As Integer, rest As Integer = n
                For d = arr.Rank - 1 To 0 Step -1
                    index(d) = rest Mod arr.GetLength(d) : rest \= arr.GetLength(d)
                Next
                action(index)
            Next
        End Sub

        Public Function CreateArray6(Of T)(ParamArray bounds As Object()) As Array
            Return NewArray(GetType(T), bounds)
        End Function

        Public Sub Redim6(ByRef arr As Object, ParamArray bounds As Object())
            arr = NewArray(If(TryCast(arr, Array)?.GetType().GetElementType(), GetType(Object)), bounds)
        End Sub

        Public Sub RedimPreserve6(ByRef arr As Object, ParamArray bounds As Object())
            Dim old = TryCast(arr, Array)
            Redim6(arr, bounds)
            If old IsNot Nothing Then arr = CompilerServices.Utils.CopyArray(old, DirectCast(arr, Array))
        End Sub

        ''' <summary>A copy of an array, as VB6 assigns arrays; DeepCloning clones each ICloneable element too.</summary>
        Public Function CloneArray6(arr As Object, Optional DeepCloning As Boolean = False) As Object
            Dim copy = TryCast(TryCast(arr, Array)?.Clone(), Array)
            If DeepCloning AndAlso copy IsNot Nothing Then
                ForEachIndex(copy, Sub(index) If TypeOf copy.GetValue(index) Is ICloneable Then copy.SetValue(DirectCast(copy.GetValue(index), ICloneable).Clone(), index))
            End If
            Return copy
        End Function

        ''' <summary>Erase of a fixed-size array: every element back to its initial value.</summary>
        Public Sub ClearArray6(arr As Array)
            Array.Clear(arr, 0, arr.Length)
            InitializeElements(arr)
        End Sub

        ''' <summary>Erase of a dynamic array: it is released.</summary>
        Public Sub Erase6(ByRef arr As Object)
            arr = Nothing
        End Sub

        Public Function LBound6(arr As Object, Optional rank As Integer = 1) As Integer
            Return LBound(arr, rank)
        End Function

        Public Function UBound6(arr As Object, Optional rank As Integer = 1) As Integer
            Return UBound(arr, rank)
        End Function

#End Region

#Region "Dates and math"

        Public Property Calendar6 As VBA.VbCalendar

        Public ReadOnly Property Timer6 As Single
            Get
                Return CSng(DateAndTime.Timer)
            End Get
        End Property

        Public Function DateAdd6(Interval As String, Number As Double, DateValue As Object) As Date
            Return DateAdd(Interval, Number, DateValue)
        End Function

        Public Function DateDiff6(Interval As String, Date1 As Object, Date2 As Object, Optional DayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday, Optional WeekOfYear As FirstWeekOfYear = FirstWeekOfYear.Jan1) As Long
            Return DateDiff(Interval, Date1, Date2, DayOfWeek, WeekOfYear)
        End Function

        Public Function DatePart6(Interval As String, DateValue As Object, Optional DayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday, Optional WeekOfYear As FirstWeekOfYear = FirstWeekOfYear.Jan1) As Integer
            Return DatePart(Interval, DateValue, DayOfWeek, WeekOfYear)
        End Function

        Public Function Weekday6(DateValue As Date, Optional DayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday) As Integer
            Return Weekday(DateValue, DayOfWeek)
        End Function

        ''' <summary>The absolute value in the type of the argument.</summary>
        Public Function Abs6(Number As Object) As Object
            Return Math.Abs(Number)
        End Function

        ''' <summary>Rounds half to even, as VB6 does.</summary>
        Public Function Round6(Number As Object, Optional NumDigitsAfterDecimal As Integer = 0) As Object
            Return Math.Round(Number, NumDigitsAfterDecimal)
        End Function

#End Region

#Region "Files"

        Public Sub FileOpen6(FileNumber As Integer, FileName As String, Mode As OpenMode, Optional Access As OpenAccess = OpenAccess.Default, Optional Share As OpenShare = OpenShare.Default, Optional RecordLength As Integer = -1)
            FileOpen(FileNumber, FileName, Mode, Access, Share, RecordLength)
        End Sub

        Public Sub FileClose6(ParamArray FileNumbers As Integer())
            FileClose(FileNumbers)
        End Sub

        Public Sub FileReset6()
            Reset()
        End Sub

        ''' <summary>.NET hands out numbers 1 to 255 only, whatever the range asked for.</summary>
        Public Function FreeFile6(Optional RangeNumber As Integer = 0) As Integer
            Return FreeFile()
        End Function

        ' Print # and Write # items; a fixed-length string is written as its text.
        Private Function Items(Output As Object()) As Object()
            Return Output.Select(Function(x) If(TypeOf x Is VB6FixedString, x.Value, x)).ToArray()
        End Function

        Public Sub FilePrint6(FileNumber As Integer, ParamArray Output As Object())
            Print(FileNumber, Items(Output))
        End Sub

        Public Sub FilePrintLine6(FileNumber As Integer, ParamArray Output As Object())
            PrintLine(FileNumber, Items(Output))
        End Sub

        Public Sub FileWrite6(FileNumber As Integer, ParamArray Output As Object())
            Write(FileNumber, Items(Output))
        End Sub

        Public Sub FileWriteLine6(FileNumber As Integer, ParamArray Output As Object())
            WriteLine(FileNumber, Items(Output))
        End Sub

        ''' <summary>Reads one item of Input #; the caller converts it to the variable's type.</summary>
        Public Sub FileInput6(FileNumber As Integer, ByRef Value As Object)
            Input(FileNumber, Value)
        End Sub

        Public Function FileLineInput6(FileNumber As Integer) As String
            Return LineInput(FileNumber)
        End Function

        Public Function FileInputString6(FileNumber As Integer, CharCount As Integer) As String
            Return InputString(FileNumber, CharCount)
        End Function

        ''' <summary>Number bytes of a file, as a string of bytes.</summary>
        Public Function InputB6(Number As Integer, FileNumber As Integer) As String
            Dim bytes(Number - 1) As Byte
            FileGet(FileNumber, bytes)
            Return ByteArrayToString6(bytes)
        End Function

        ' FileGet or FilePut of the value's own type, which reads or writes it as VB6 does; the Object
        ' forms, for a value of no such type, add a type code first, as VB6 does for a Variant.
        Private Function TypedFileIO(name As String, FileNumber As Integer, item As Object, RecordNumber As Long) As Object
            Dim type As Type = If(item?.GetType(), GetType(Object))
            Dim method = GetType(FileSystem).GetMethod(name, {GetType(Integer), If(name = "FileGet", type.MakeByRefType(), type), GetType(Long)})
            If method Is Nothing Then method = GetType(FileSystem).GetMethod(name & "Object")
            Dim args As Object() = {FileNumber, item, RecordNumber}
            method.Invoke(Nothing, args)
            Return args(1)
        End Function

        ''' <summary>Get #; a converted UDT reads its own fields from the record's position.</summary>
        Public Sub FileGet6(Of T)(FileNumber As Integer, ByRef Value As T, Optional RecordNumber As Long = -1, Optional ArrayIsDynamic As Boolean = False, Optional StringIsFixedLength As Boolean = False)
            Dim item As Object = Value
            If TypeOf item Is IVB6FileGetPut Then
                If RecordNumber > 0 Then Seek(FileNumber, RecordNumber)
                item = DirectCast(item, IVB6FileGetPut).Read(FileNumber, RecordNumber, ArrayIsDynamic, StringIsFixedLength)
            ElseIf TypeOf item Is Array Then
                FileGet(FileNumber, DirectCast(item, Array), RecordNumber, ArrayIsDynamic, StringIsFixedLength)
            ElseIf TypeOf item Is VB6FixedString OrElse TypeOf item Is String Then
                Dim text As String = If(TryCast(item, VB6FixedString)?.Value, CStr(item))
                FileGet(FileNumber, text, RecordNumber, StringIsFixedLength)
                If TypeOf item Is VB6FixedString Then item.Value = text Else item = text
            Else
                item = TypedFileIO("FileGet", FileNumber, item, RecordNumber)
            End If
            Value = DirectCast(item, T)
        End Sub

        Public Sub FilePut6(Of T)(FileNumber As Integer, Value As T, Optional RecordNumber As Long = -1, Optional ArrayIsDynamic As Boolean = False, Optional StringIsFixedLength As Boolean = False)
            Dim item As Object = Value
            If TypeOf item Is IVB6FileGetPut Then
                If RecordNumber > 0 Then Seek(FileNumber, RecordNumber)
                DirectCast(item, IVB6FileGetPut).Write(FileNumber, RecordNumber, ArrayIsDynamic, StringIsFixedLength)
            ElseIf TypeOf item Is Array Then
                FilePut(FileNumber, DirectCast(item, Array), RecordNumber, ArrayIsDynamic, StringIsFixedLength)
            ElseIf TypeOf item Is String Then
                FilePut(FileNumber, CStr(item), RecordNumber, StringIsFixedLength)
            Else
                TypedFileIO("FilePut", FileNumber, item, RecordNumber)
            End If
        End Sub

        ''' <summary>After a read past the end, as VB6 ignores it: the file stays at its end.</summary>
        Public Sub FileSetEOF6(FileNumber As Integer)
            Seek(FileNumber, LOF(FileNumber) + 1)
        End Sub

        Public Sub FileLock6(FileNumber As Integer, Optional FromRecord As Long = -1, Optional ToRecord As Long = -1)
            If FromRecord < 0 Then Lock(FileNumber) Else Lock(FileNumber, FromRecord, If(ToRecord < 0, FromRecord, ToRecord))
        End Sub

        Public Sub FileUnlock6(FileNumber As Integer, Optional FromRecord As Long = -1, Optional ToRecord As Long = -1)
            If FromRecord < 0 Then Unlock(FileNumber) Else Unlock(FileNumber, FromRecord, If(ToRecord < 0, FromRecord, ToRecord))
        End Sub

        Public Function FileSeek6(FileNumber As Integer) As Long
            Return Seek(FileNumber)
        End Function

        Public Sub FileSeek6(FileNumber As Integer, Position As Long)
            Seek(FileNumber, Position)
        End Sub

        Public Sub FileWidth6(FileNumber As Integer, RecordWidth As Integer)
            FileWidth(FileNumber, RecordWidth)
        End Sub

        Public Function EOF6(FileNumber As Integer) As Boolean
            Return EOF(FileNumber)
        End Function

        Public Function LOF6(FileNumber As Integer) As Long
            Return LOF(FileNumber)
        End Function

        Public Function Loc6(FileNumber As Integer) As Long
            Return Loc(FileNumber)
        End Function

        Public Function FileAttr6(FileNumber As Integer) As Integer
            Return FileAttr(FileNumber)
        End Function

        Public Function FileDateTime6(PathName As String) As Date
            Return FileDateTime(PathName)
        End Function

        Public Function CurDir6(Optional Drive As Object = Nothing) As String
            Return If(Drive Is Nothing, CurDir(), CurDir(CChar(Drive)))
        End Function

        Public Function Dir6(Optional PathName As String = Nothing, Optional Attributes As FileAttribute = FileAttribute.Normal) As String
            Return If(PathName Is Nothing, Dir(), Dir(PathName, Attributes))
        End Function

#End Region

#Region "Interaction"

        Public ReadOnly App6 As New VB6App()
        Public ReadOnly Clipboard6 As New VB6Clipboard()
        Public ReadOnly Screen6 As New VB6Screen()
        Public ReadOnly Licenses6 As New VB6Licenses()
        Public ReadOnly Printers6 As New VB6Printers()
        ''' <summary>Objects that must live as long as the program, such as delegates handed to a DLL.</summary>
        Public ReadOnly KeepAliveObjects6 As New List(Of Object)

        Public Function MsgBox6(Prompt As Object, Optional Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional Title As Object = Nothing) As MsgBoxResult
            Return MsgBox(Prompt, Buttons, Title)
        End Function

        Public Function InputBox6(Prompt As String, Optional Title As String = "", Optional DefaultResponse As String = "", Optional XPos As Integer = -1, Optional YPos As Integer = -1) As String
            Return InputBox(Prompt, Title, DefaultResponse, XPos, YPos)
        End Function

        Public Sub AppActivate6(Title As Object, Optional Wait As Boolean = False)
            AppActivate(Title)
        End Sub

        Public Function CreateObject6(ClassName As String, Optional ServerName As String = "") As Object
            Return CreateObject(ClassName, ServerName)
        End Function

        ''' <summary>Handles the waiting window messages; gives the number of open forms.</summary>
        Public Function DoEvents6() As Integer
            Application.DoEvents()
            Return Application.OpenForms.Count
        End Function

        ''' <summary>The End statement: ends the message loops and closes the forms.</summary>
        Public Sub ApplicationExit6()
            Application.Exit()
        End Sub

        ''' <summary>Loads a form or control without showing it.</summary>
        Public Sub Load6(obj As Object)
            DirectCast(obj, Control).CreateControl()
        End Sub

        ''' <summary>Closes a form, whose QueryUnload gets vbFormCode; a control added at run time is removed.</summary>
        Public Sub Unload6(obj As Object)
            If TypeOf obj Is Form Then ClosingByCode = DirectCast(obj, Form) : ClosingByCode.Close() : ClosingByCode = Nothing Else DirectCast(obj, Control).Dispose()
        End Sub

        ''' <summary>
        ''' VB6's Controls of a form or user control, which For Each walks: every control on it,
        ''' also those inside frames and pictures, but not the inside of a user control on it.
        ''' </summary>
        <Extension>
        Public Iterator Function Controls6(parent As Control) As IEnumerable(Of Control)
            For Each ctl As Control In parent.Controls
                Yield ctl
                If TypeOf ctl IsNot ContainerControl Then
                    For Each child In Controls6(ctl)
                        Yield child
                    Next
                End If
            Next
        End Function

        ''' <summary>A new instance of a variable declared As New, at its first use.</summary>
        Public Function AutoNew6(Of T As New)(ByRef obj As T) As T
            If obj Is Nothing Then obj = New T()
            Return obj
        End Function

        ''' <summary>VB6's Debug.Print: items one after the other, SPC and TAB as spaces and a tab.</summary>
        Public Sub DebugPrint6(ParamArray items As Object())
            Debug.Write(String.Concat(items.Select(Function(x) If(TypeOf x Is SpcInfo, Space(x.Count), If(TypeOf x Is TabInfo, vbTab, CStr(x))))))
        End Sub

        Public Sub DebugPrintLine6(ParamArray items As Object())
            DebugPrint6(items)
            Debug.WriteLine("")
        End Sub

        ''' <summary>No .NET variable has a fixed address; VarPtr has no counterpart.</summary>
        Public Function VarPtr6(var As Object) As Integer
            Throw New NotSupportedException("VarPtr: a .NET variable has no fixed address.")
        End Function

        ''' <summary>Objects move in .NET: a number that identifies the object stands for its address, 0 for Nothing.</summary>
        Public Function ObjPtr6(var As Object) As Integer
            Return If(var Is Nothing, 0, RuntimeHelpers.GetHashCode(var))
        End Function

        Public Function StrPtr6(var As String) As Integer
            Return ObjPtr6(var)
        End Function

#End Region

#Region "Pictures, fonts and resources"

        Public Function LoadPicture6(Optional FileName As String = "", Optional Size As Integer = 0, Optional ColorDepth As Integer = 0, Optional X As Single = 0, Optional Y As Single = 0) As Image
            Return If(FileName = "", Nothing, Image.FromFile(FileName))
        End Function

        Public Sub SavePicture6(Picture As Image, FileName As String)
            Picture.Save(FileName)
        End Sub

        Public Function BitmapToIcon6(picture As Image) As Icon
            Return Icon.FromHandle(DirectCast(picture, Bitmap).GetHicon())
        End Function

        ''' <summary>vbPicTypeNone, vbPicTypeBitmap or vbPicTypeMetafile.</summary>
        Public Function GetPictureType6(picture As Image) As Short
            Return If(picture Is Nothing, 0S, If(TypeOf picture Is Imaging.Metafile, 2S, 1S))
        End Function

        Public Function GetPictureHandle6(picture As Image) As Integer
            Return If(picture Is Nothing, 0, DirectCast(picture, Bitmap).GetHbitmap().ToInt32())
        End Function

        ' A Font cannot change: each setter makes a new font with the one property changed.
        Private Sub ChangeStyle(ByRef font As Font, style As FontStyle, value As Boolean)
            font = New Font(font, If(value, font.Style Or style, font.Style And Not style))
        End Sub

        Public Sub FontChangeBold6(ByRef font As Font, value As Boolean)
            ChangeStyle(font, FontStyle.Bold, value)
        End Sub

        Public Sub FontChangeItalic6(ByRef font As Font, value As Boolean)
            ChangeStyle(font, FontStyle.Italic, value)
        End Sub

        Public Sub FontChangeUnderline6(ByRef font As Font, value As Boolean)
            ChangeStyle(font, FontStyle.Underline, value)
        End Sub

        Public Sub FontChangeStrikeout6(ByRef font As Font, value As Boolean)
            ChangeStyle(font, FontStyle.Strikeout, value)
        End Sub

        Public Sub FontChangeName6(ByRef font As Font, value As String)
            font = New Font(value, font.Size, font.Style)
        End Sub

        Public Sub FontChangeSize6(ByRef font As Font, value As Single)
            font = New Font(font.FontFamily, value, font.Style)
        End Sub

        Public Sub FontChangeGdiCharSet6(ByRef font As Font, value As Byte)
            font = New Font(font.FontFamily, font.Size, font.Style, font.Unit, value)
        End Sub

        ''' <summary>VB6 weights: 400 normal, 700 bold; above 550 is bold.</summary>
        Public Function GetFontWeight6(font As Font) As Short
            Return If(font.Bold, 700S, 400S)
        End Function

        Public Sub SetFontWeight6(ByRef font As Font, value As Short)
            FontChangeBold6(font, value > 550)
        End Sub

        ' The converted project keeps its VB6 resources in its own My.Resources, as str101, bmp101 ...
        Private Function LoadResource(prefix As String, id As Object) As Object
            Dim asm = Reflection.Assembly.GetEntryAssembly()
            Dim name = asm.GetManifestResourceNames().First(Function(n) n.EndsWith(".Resources.resources"))
            Return New ResourceManager(name.Substring(0, name.Length - ".resources".Length), asm).GetObject(prefix & CStr(id))
        End Function

        Public Function LoadResString6(id As Object) As String
            Return CStr(LoadResource("str", id))
        End Function

        ''' <summary>resType: 0 bitmap, 1 icon, 2 cursor.</summary>
        Public Function LoadResPicture6(id As Object, resType As Integer) As Object
            Return LoadResource(Choose(resType + 1, "bmp", "ico", "cur"), id)
        End Function

        ''' <summary>resType: 1 cursor, 2 bitmap, 3 icon, 6 string.</summary>
        Public Function LoadResData6(id As Object, resType As Integer) As Object
            Return LoadResource(Choose(resType, "cur", "bmp", "ico", "", "", "str"), id)
        End Function

#End Region

    End Module

End Namespace
