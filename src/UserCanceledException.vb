' Signals that the user aborted the conversion, with a Portuguese default message.
Option Strict On

Public Class UserCanceledException
    Inherits ApplicationException
    Public Sub New(Optional ByVal msg As String = "Conversão abortada pelo usuário. ")
        MyBase.New(msg)
    End Sub
End Class
