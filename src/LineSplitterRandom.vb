' Splits text into CRLF-separated lines by recording each line's start and length once, so any
' line can be read in any order with a single Substring.
Imports VBLibrary

Public Class LineSplitterRandom
   Private ReadOnly _text As String
   Private ReadOnly _textLength As Integer
   Private _lineLength() As Int16
   Private _lineStart() As Integer
   Public Sub New(text As String)
      Me._text = Functions.FixNullString(text)
      Me._textLength = Me._text.Length
      ' Initial capacity assumes about 30 characters per line; when full, the arrays grow by 5000
      ' entries.
      Dim expectedLength As Integer = Me._textLength \ 30
      ReDim Me._lineStart(expectedLength)
      ReDim Me._lineLength(expectedLength)
      Dim count As Integer = 0
      Dim lineStart As Integer = 0
      For i As Integer = 0 To Me._textLength - 2
         If (text(i) = ControlChars.Cr) AndAlso (text(i + 1) = ControlChars.Lf) Then
            If count >= Me._lineStart.Length Then
               ReDim Preserve Me._lineStart(Me._lineStart.Length + 5000)
               ReDim Preserve Me._lineLength(Me._lineLength.Length + 5000)
            End If
            Me._lineStart(count) = lineStart
            ' Lengths are Int16, so CShort throws OverflowException for a line longer than 32767
            ' characters.
            Me._lineLength(count) = CShort(i - lineStart)
            lineStart = i + 2
            count += 1
         End If
      Next
      ' Trims the arrays to count + 1 entries; the last slot holds the text after the final CRLF,
      ' which may be empty, so Length is the number of CRLF pairs plus one.
      ReDim Preserve Me._lineStart(count)
      ReDim Preserve Me._lineLength(count)
      Me._lineStart(count) = lineStart
      Me._lineLength(count) = CShort(Me._textLength - lineStart)
   End Sub
   Public ReadOnly Property Length As Integer
      Get
         Return Me._lineStart.Length
      End Get
   End Property
   Default Public ReadOnly Property Line(index As Integer) As String
      Get
         Return Me._text.Substring(Me._lineStart(index), Me._lineLength(index))
      End Get
   End Property
End Class
