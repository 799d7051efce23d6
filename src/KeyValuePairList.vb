''' <summary>
''' Keeps key/value pairs in a list, so insertion order is kept and Add accepts duplicate keys.
''' Every keyed operation scans from the start and sees only the first pair with a given key.
''' </summary>
Public Class KeyValuePairList(Of K, V)
   Inherits List(Of KeyValuePair(Of K, V))

   Public Overloads Sub Add(key As K, value As V)
      Dim x As New KeyValuePair(Of K, V)(key, value)
      MyBase.Add(x)
   End Sub

   Public Function ContainsKey(key As K) As Boolean
      Return GetIndex(key, False) >= 0
   End Function

   Private Function GetIndex(key As K, throwIfNotFound As Boolean) As Integer
      For idx As Integer = 0 To Me.Count - 1
         If MyBase.Item(idx).Key.Equals(key) Then Return idx
      Next
      ' Remove and the Item getter pass True, so a missing key throws there. ContainsKey and
      ' TryGetValue get -1 instead.
      If throwIfNotFound Then Throw New Exception
      Return -1
   End Function

   Public Overloads Sub Remove(key As K)
      RemoveAt(GetIndex(key, True))
   End Sub

   Public Function TryGetValue(key As K, ByRef value As V) As Boolean
      Dim idx = GetIndex(key, False)
      If idx >= 0 Then
         With MyBase.Item(idx)
            value = .Value
         End With
         Return True
      Else
         Return False
      End If
   End Function

   Default Public Overloads Property Item(key As K) As V
      Get
         Return MyBase.Item(GetIndex(key, True)).Value
      End Get
      Set(ByVal value As V)
         ' Replaces the pair in place so it keeps its position, and appends when the key is
         ' absent.
         Dim idx = GetIndex(key, False)
         If idx >= 0 Then
            Me.RemoveAt(idx)
            Dim x As New KeyValuePair(Of K, V)(key, value)
            Me.Insert(idx, x)
         Else
            Me.Add(key, value)
         End If
      End Set
   End Property

End Class
