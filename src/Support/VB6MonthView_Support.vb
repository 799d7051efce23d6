' Emits initialization code for a month calendar. It writes the StartOfWeek enum name, a
' MaxSelectionCount of 1 when MultiSelect is off, and a SelectionRange built from the converted
' CurrentDate.
Imports VBMigration.Utilities
Imports VBLibrary
Imports VBLibrary.MSComCtl2

Namespace Support
<VB6ControlSupport(GetType(VB6MonthView))>
Public Class VB6MonthView_Support
    Inherits VB6ControlSupportBase

    ' -----------------------
    ' Supported control
    ' -----------------------
    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        Dim mvComp As VBComponent = info.Component
        Dim retVal As String = "§t§t§0.StartOfWeek = MSComCtl2.DayConstants."
        Dim day As DayConstants = mvComp.GetPropertyValue("StartOfWeek", DayConstants.mvwSunday)

        ' The stored day is reduced modulo 8 before it is matched against the DayConstants
        ' members.
        Select Case day Mod 8
            Case DayConstants.mvwSunday : retVal &= "mvwSunday§n"
            Case DayConstants.mvwMonday : retVal &= "mvwMonday§n"
            Case DayConstants.mvwTuesday : retVal &= "mvwTuesday§n"
            Case DayConstants.mvwWednesday : retVal &= "mvwWednesday§n"
            Case DayConstants.mvwThursday : retVal &= "mvwThursday§n"
            Case DayConstants.mvwFriday : retVal &= "mvwFriday§n"
            Case DayConstants.mvwSaturday : retVal &= "mvwSaturday§n"
        End Select
        ' The "§0" placeholder in the prefix is filled only here, after the day name has been
        ' appended, so the whole first line goes through FormatCode once.
        retVal = retVal.FormatCode(info.CompRef)

        If Not mvComp.GetPropertyValue("MultiSelect", False) Then
            retVal &= "§t§t§0.MaxSelectionCount = 1§n".FormatCode(info.CompRef)
        End If

        ' Convert properties that hold date values
        Dim currentDateCode As String = ConvertDateProperty(info, "CurrentDate")
        ' An empty result from ConvertDateProperty writes no SelectionRange line. Otherwise the
        ' same date code is used as both the start and the end of the range.
        If currentDateCode.Length > 0 Then retVal &= "§t§t§0.SelectionRange = new System.Windows.Forms.SelectionRange(§1, §1)§n".FormatCode(info.CompRef, currentDateCode)

        Return retVal
    End Function

End Class
End Namespace
