''' <summary>
''' Holds one parser diagnostic: its text, kind, category, the statement it refers to, an optional
''' exception and the time it was created. Messages can be formatted for a log and mapped to a trace
''' level. The small classes below give a dictionary of resources keyed by string and two
''' cancellable event-argument types, one carrying a progress percentage and one carrying a message.
''' </summary>
Public Class ParserMessage
    Public Text As String
    Public Kind As ParserMessageKind
    Public Statement As VBStatement
    Public Category As ParserMessageCategory
    Public Time As DateTime

    Public Exception As Exception

    Public Cancel As Boolean

    Public Sub New(kind As ParserMessageKind, text As String, statement As VBStatement, category As ParserMessageCategory)
        ' The timestamp is taken when the message is built, not when it is shown, so a log prefix
        ' reflects when the parser raised it.
        Me.Time = DateTime.Now
        Me.Text = text
        Me.Kind = kind
        Me.Statement = statement
        Me.Category = category
    End Sub

    Public Function GetMessageText(Optional appendCategory As Boolean = False) As String
        Dim messageText As String = Me.Text
        If appendCategory AndAlso Me.Category <> ParserMessageCategory.Info Then
            ' Non-Info categories are appended as four hex digits, e.g. a category value of 26
            ' gives Hex "1A", padded to " [001A]".
            messageText = String.Concat(messageText, " [", Hex(CInt(Me.Category)).PadLeft(4, "0"c), "]")
        End If
        If VBLibrary.DebugHelpers.ShowTimeInLog() Then
            messageText = "[" + Me.Time.ToString("HH:mm:ss.fff") + "] " + messageText
        End If
        Return messageText
    End Function

    ''' <summary>
    ''' Maps severity to the lowest trace level at which the message appears: Warning 2, Error 3,
    ''' any other kind 1.
    ''' </summary>
    Public Function MinimumTraceLevel() As Integer
        If Me.Kind = ParserMessageKind.Warning Then
            Return 2
        ElseIf Me.Kind = ParserMessageKind.Error Then
            Return 3
        Else
            Return 1
        End If
    End Function
End Class

Public Class ResourceDictionary
    Inherits Dictionary(Of String, VBResource)

End Class

''' <summary>
''' Inherits Cancel from CancelEventArgs, so a progress handler can request that parsing stop.
''' </summary>
Public Class ParserProgressEventArgs
    Inherits System.ComponentModel.CancelEventArgs

    Private _percentage As Integer

    Public Sub New(percentage As Integer)
        _percentage = percentage
    End Sub

    ReadOnly Property Percentage() As Integer
        Get
            Return _percentage
        End Get
    End Property

End Class

Public Class ParseMessageEventArgs
    Inherits System.ComponentModel.CancelEventArgs

    Private ReadOnly _message As ParserMessage

    Public Sub New(message As ParserMessage)
        _message = message
    End Sub

    ReadOnly Property Message() As ParserMessage
        Get
            Return _message
        End Get
    End Property
End Class
