VERSION 5.00
Begin VB.Form Form1 
   Caption         =   "Form1"
   ClientHeight    =   1800
   ClientWidth     =   4000
   Begin VB.Timer Timer1 
      Interval        =   100
   End
   Begin VB.TextBox Text1 
      Height          =   285
      Left            =   2800
      TabIndex        =   3
      Top             =   120
      Width           =   1000
   End
   Begin Runtime.Gauge Gauge1 
      Height          =   600
      Left            =   120
      TabIndex        =   2
      Top             =   1000
      Width           =   2400
   End
   Begin VB.CommandButton cmdAction 
      Caption         =   "Two"
      Height          =   375
      Index           =   1
      Left            =   1560
      TabIndex        =   1
      Top             =   120
      Width           =   1215
   End
   Begin VB.CommandButton cmdAction 
      Caption         =   "One"
      Height          =   375
      Index           =   0
      Left            =   120
      TabIndex        =   0
      Top             =   120
      Width           =   1215
   End
End
Attribute VB_Name = "Form1"
Attribute VB_PredeclaredId = True
Option Explicit

Private Sub Form_Initialize()
    LogLine "Initialize"
End Sub

Private Sub Form_Load()
    LogLine "Load"
    Text1.Text = "x"
End Sub

Private Sub Text1_Change()
    LogLine "Change " & Text1.Text
End Sub

Private Sub Timer1_Timer()
    Timer1.Enabled = False
    LogLine "Timer"
    cmdAction(1).Value = True
End Sub

Private Sub cmdAction_Click(Index As Integer)
    LogLine "Click " & Index
    Gauge1.Value = (Index + 1) * 50
    Caption = cmdAction(Index).Caption & " " & cmdAction.Count
End Sub

Private Sub Gauge1_Full()
    LogLine "Full"
    Unload Me
End Sub

Private Sub Form_QueryUnload(Cancel As Integer, UnloadMode As Integer)
    LogLine "QueryUnload " & UnloadMode
End Sub

Private Sub Form_Unload(Cancel As Integer)
    LogLine "Unload"
End Sub
