VERSION 5.00
Begin VB.UserControl Gauge 
   ClientHeight    =   600
   ClientWidth     =   2400
   ScaleHeight     =   600
   ScaleWidth      =   2400
End
Attribute VB_Name = "Gauge"
Option Explicit

Public Event Full()

Private m_Value As Integer

Public Property Let Value(ByVal NewValue As Integer)
    m_Value = NewValue
    If m_Value >= 100 Then RaiseEvent Full
End Property

Private Sub UserControl_Initialize()
    m_Value = 0
End Sub

Private Sub UserControl_ReadProperties(PropBag As PropertyBag)
    m_Value = PropBag.ReadProperty("Value", 0)
End Sub
