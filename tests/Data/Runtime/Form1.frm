VERSION 5.00
Begin VB.Form Form1 
   Caption         =   "Form1"
   ClientHeight    =   1800
   ClientWidth     =   4000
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

Private Sub cmdAction_Click(Index As Integer)
    Gauge1.Value = (Index + 1) * 50
    Caption = cmdAction(Index).Caption & " " & cmdAction.Count
End Sub

Private Sub Gauge1_Full()
    Unload Me
End Sub
