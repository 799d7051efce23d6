Attribute VB_Name = "Main"
Option Explicit
'## project:ArrayBounds ForceZero

Private Type Person
    Name As String * 8
    Age As Integer
End Type

Sub Main()
    Dim f As Integer, i As Integer, total As Long
    Dim parts() As String, nums(1 To 5) As Long
    Dim code As String * 6, p As Person, d As Date

    parts = Split("alpha,beta,gamma", ",")
    ReDim Preserve parts(UBound(parts) + 1)
    parts(UBound(parts)) = "delta"
    For i = LBound(nums) To UBound(nums)
        nums(i) = i * i
        total = total + nums(i)
    Next
    code = "AB"
    p.Name = "Christopher"
    d = DateSerial(2024, 1, 31) + 30
    f = FreeFile
    Open "out.txt" For Output As #f
    Print #f, "count"; UBound(parts) - LBound(parts) + 1; Join(parts, "+"); total
    Print #f, "["; code; "] "; Len(code); " ["; p.Name; "] "; Format$(d, "yyyy-mm-dd"); " "; Mid$(parts(1), 2, 3)
    Close #f
    If Len(Command$) = 0 Then MsgBox Format$(Now, "Long Date"), vbInformation
    Form1.Show vbModal
End Sub

Public Sub LogLine(ByVal s As String)
    Dim f As Integer
    f = FreeFile
    Open Command$ For Append As #f
    Print #f, s
    Close #f
End Sub
