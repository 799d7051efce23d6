Attribute VB_Name = "Main"
Option Explicit

Public Const APP_TITLE As String = "Sample"
Private m_total As Long

Public Sub Main()
    Dim c As New Counter
    c.Add 2: c.Add 3
    m_total = c.Total
    MsgBox APP_TITLE & " " & _
        CStr(m_total)
    Form1.Show
End Sub

Public Function Twice(ByVal n As Integer) As Integer
    Twice = n * 2
End Function

Private Sub Report(ByVal note As String)
End Sub
