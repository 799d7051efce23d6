' Mirrors VBA.DateTime. At class level it also carries the translate name DateAndTime, which the
' other StandardModule mirrors here do not. Component functions return Int16 to match the VB6
' Integer width. Date, time and now appear as settable shared properties, each with a String-typed
' sibling for the text form. Several functions map to 6-suffixed targets, while the rest keep
' their names or take a qualified one.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA.DateTime")>
        <VB6TranslateAttribute("DateAndTime")>
        Public Class DateTime
            ''' <summary>
            ''' The interval is a String code and the amount a Double; the target DateAdd6 takes the
            ''' same three values.
            ''' </summary>
            <VB6TranslateAttribute("DateAdd6")>
            Public Shared Function DateAdd(ByVal interval As String, ByVal number As Double, ByVal dateVal As Date) As Date
                Return #12/30/1899#
            End Function
            ''' <summary>
            ''' DateDiff defaults firstDayOfWeek to vbUseSystemDayOfWeek (0), while DatePart and
            ''' Weekday below default to vbSunday (1). These defaults are part of the recorded
            ''' signature, so changing one changes how calls without that argument are read.
            ''' </summary>
            <VB6TranslateAttribute("DateDiff6")>
            Public Shared Function DateDiff(ByVal interval As String, ByVal date1 As Date, ByVal date2 As Date, Optional ByVal firstDayOfWeek As VbDayOfWeek = VbDayOfWeek.vbUseSystemDayOfWeek, Optional ByVal firstWeekOfYear As VbFirstWeekOfYear = VbFirstWeekOfYear.vbFirstJan1) As Integer
                Return 0
            End Function
            <VB6TranslateAttribute("DatePart6")>
            Public Shared Function DatePart(ByVal interval As String, ByVal date1 As Date, Optional ByVal firstDayOfWeek As VbDayOfWeek = VbDayOfWeek.vbSunday, Optional ByVal firstWeekOfYear As VbFirstWeekOfYear = VbFirstWeekOfYear.vbFirstJan1) As Integer
                Return 0
            End Function
            <VB6TranslateAttribute("DateSerial")>
            Public Shared Function DateSerial(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer) As Date
                Return #12/30/1899#
            End Function
            <VB6TranslateAttribute("DateValue")>
            Public Shared Function DateValue(ByVal [date] As String) As Date
                Return #12/30/1899#
            End Function
            ''' <summary>
            ''' Day maps to the qualified name VB.Day, while Hour, Minute, Month, Second and Year
            ''' map to bare names.
            ''' </summary>
            <VB6TranslateAttribute("VB.Day")>
            Public Shared Function Day(ByVal date1 As Date) As Int16
                Return 0
            End Function

            <VB6TranslateAttribute("Hour")>
            Public Shared Function Hour(ByVal date1 As Date) As Int16
                Return 0
            End Function
            <VB6TranslateAttribute("Minute")>
            Public Shared Function Minute(ByVal date1 As Date) As Int16
                Return 0
            End Function
            <VB6TranslateAttribute("Month")>
            Public Shared Function Month(ByVal date1 As Date) As Int16
                Return 0
            End Function
            <VB6TranslateAttribute("Second")>
            Public Shared Function Second(ByVal date1 As Date) As Int16
                Return 0
            End Function
            <VB6TranslateAttribute("TimeSerial")>
            Public Shared Function TimeSerial(ByVal hour As Integer, ByVal minute As Integer, ByVal second As Integer) As Date
                Return #12/30/1899#
            End Function
            <VB6TranslateAttribute("TimeValue")>
            Public Shared Function TimeValue(ByVal time As String) As Date
                Return #12/30/1899#
            End Function
            <VB6TranslateAttribute("Weekday6")>
            Public Shared Function Weekday(ByVal dateVal As Date, Optional ByVal firstDayOfWeek As VbDayOfWeek = VbDayOfWeek.vbSunday) As Int16
                Return 0
            End Function
            <VB6TranslateAttribute("Year")>
            Public Shared Function Year(ByVal date1 As Date) As Int16
                Return 0
            End Function
            ''' <summary>
            ''' Calendar is the only member here with a warning ID, CalendarNotSupported, and its
            ''' type VbCalendar comes from VBLibrary.VBA rather than from a mirror enum.
            ''' </summary>
            <VB6TranslateAttribute("Calendar6", VB6WarningID.CalendarNotSupported)>
            Public Shared Property Calendar() As VBLibrary.VBA.VbCalendar
                Get
                    Return Nothing
                End Get
                Set(ByVal value As VBLibrary.VBA.VbCalendar)
                End Set
            End Property
            <VB6TranslateAttribute("Now")>
            Public Shared Property Now() As Date
                Get
                    Return #12/30/1899#
                End Get
                Set(ByVal value As Date)
                End Set
            End Property
            ''' <summary>
            ''' Date is bracketed because it is a VB keyword; the property translates to Today.
            ''' </summary>
            <VB6TranslateAttribute("Today")>
            Public Shared Property [Date]() As Date
                Get
                    Return #12/30/1899#
                End Get
                Set(ByVal value As Date)
                End Set
            End Property
            ''' <summary>
            ''' This is the String-typed counterpart of [Date] and translates to DateString;
            ''' Time_Dollar pairs with Time in the same way.
            ''' </summary>
            <VB6TranslateAttribute("DateString")>
            Public Shared Property Date_Dollar() As String
                Get
                    Return Nothing
                End Get
                Set(ByVal value As String)
                End Set
            End Property
            ''' <summary>
            ''' Time translates to TimeOfDay, not to a name containing Time alone.
            ''' </summary>
            <VB6TranslateAttribute("TimeOfDay")>
            Public Shared Property Time() As Date
                Get
                    Return #12/30/1899#
                End Get
                Set(ByVal value As Date)
                End Set
            End Property
            <VB6TranslateAttribute("TimeString")>
            Public Shared Property Time_Dollar() As String
                Get
                    Return Nothing
                End Get
                Set(ByVal value As String)
                End Set
            End Property
            ''' <summary>
            ''' Timer is read-only, returns Single and maps to Timer6.
            ''' </summary>
            <VB6TranslateAttribute("Timer6")>
            Public Shared ReadOnly Property Timer() As Single
                Get
                    Return 0
                End Get
            End Property
        End Class
    End Class
End Namespace
