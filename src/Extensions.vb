''' <summary>
''' Adds items to a collection while holding a lock on the collection object, and tests strings for
''' a single character.
''' </summary>
Friend Module Extensions
  <Runtime.CompilerServices.Extension>
  Public Sub SafeAdd(Of T)(ByVal col As ICollection(Of T), ByVal item As T)
    SyncLock col
      col.Add(item)
    End SyncLock
  End Sub

  ''' <summary>
  ''' The lock is held for the whole range, so other code locking the same collection cannot
  ''' interleave its additions with these.
  ''' </summary>
  Public Sub SafeAddRange(Of T)(ByVal col As ICollection(Of T), ByVal collection As IEnumerable(Of T))
    SyncLock col
      For Each item As T In collection
        col.Add(item)
      Next
    End SyncLock
  End Sub

#Region "System.String"

  <Runtime.CompilerServices.Extension>
  Public Function ContainsChar(ByVal text As String, ByVal value As Char) As Boolean
    Return text.IndexOf(value) >= 0
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function EndsWithChar(ByVal text As String, ByVal value As Char) As Boolean
    ' An empty string returns False rather than indexing position -1.
    Return text.Length > 0 AndAlso text(text.Length - 1) = value
  End Function

  <Runtime.CompilerServices.Extension>
  Public Function StartsWithChar(ByVal text As String, ByVal value As Char) As Boolean
    Return text.Length > 0 AndAlso text(0) = value
  End Function
#End Region
End Module
