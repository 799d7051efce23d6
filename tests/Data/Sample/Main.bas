Attribute VB_Name = "Main"
Option Explicit

Public Const APP_TITLE As String = "Sample"
Private m_total As Long

Public Enum Greeting
    GreetNone
    GreetHello
End Enum

Public Sub Main()
    Dim c As New Counter
    c.Add 2: c.Add 3
    m_total = c.Total
    MsgBox APP_TITLE & " " & _
        CStr(m_total)
    Do
        m_total = m_total - 1
    Loop While m_total > 10
    MsgBox LoadResString(GreetHello)
    Form1.Show
End Sub

Public Function Twice(ByVal n As Integer) As Integer
    Twice = n * 2
End Function

Private Sub Report(ByVal note As String)
End Sub
