' Splits text into CRLF-separated lines for access by index. When DebugHelpers.AutoCollectLevel()
' is 0, it splits everything up front; otherwise it counts the lines once and extracts each one
' lazily, keeping only the current line, so indexes must not decrease.
Imports VBLibrary

Public Class LineSplitter
   Private ReadOnly _length As Integer
   Private ReadOnly _text As String
   Private ReadOnly _textLength As Integer
   Private _lineLength As Integer = -1
   Private _lineNumber As Integer
   Private _lineStart As Integer
   Private _lineText As String
   Private _lines As String()
   Public Sub New(text As String)
      If DebugHelpers.AutoCollectLevel() = 0 Then
         Me._lines = Functions.FixNullString(text).Split(New String() {vbCrLf}, StringSplitOptions.None)
         Me._length = Me._lines.Length
         Exit Sub
      End If
      Me._text = Functions.FixNullString(text)
      Me._textLength = Me._text.Length
      ' Line count is the number of CRLF pairs plus one, so a trailing CRLF adds an empty last
      ' line, as String.Split does.
      Me._length = 1
      For i As Integer = 0 To Me._textLength - 2
         If (text(i) = ControlChars.Cr) AndAlso (text(i + 1) = ControlChars.Lf) Then
            Me._length += 1
            If Me._lineLength < 0 Then Me._lineLength = i
         End If
      Next
      If Me._lineLength < 0 Then Me._lineLength = Me._textLength
      Me._lineText = Me._text.Substring(Me._lineStart, Me._lineLength)
   End Sub
   Default Public ReadOnly Property Line(index As Integer) As String
      Get
         If Me._lines IsNot Nothing Then Return Me._lines(index)
         If index = Me._lineNumber Then Return Me._lineText
         ' Lazy mode only moves forward.
         If index < Me._lineNumber Then Throw New ArgumentException("Esta linha já foi processada")
         For i As Integer = Me._lineNumber + 1 To index
            Me._lineStart += Me._lineLength + 2
            Me._lineLength = -1
            For j As Integer = Me._lineStart To Me._textLength - 2
               If (Me._text(j) = ControlChars.Cr) AndAlso (Me._text(j + 1) = ControlChars.Lf) Then
                  Me._lineLength = j - Me._lineStart
                  Exit For
               End If
            Next
         Next
         ' With no further CRLF, the line runs to the end of the text, giving cd with length 6 - 4
         ' = 2.
         If Me._lineLength < 0 Then Me._lineLength = Me._textLength - Me._lineStart
         Me._lineNumber = index
         Me._lineText = Me._text.Substring(Me._lineStart, Me._lineLength)
         Return Me._lineText
      End Get
   End Property
   Public ReadOnly Property Length As Integer
      Get
         Return Me._length
      End Get
   End Property
End Class
