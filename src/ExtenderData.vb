''' <summary>
''' Holds one loaded extension together with its name, description and priority, which are fixed at
''' construction, and an enabled flag that can be changed later. Instances compare by descending
''' priority, so sorting a list of them puts the highest priority first.
''' </summary>
Public Class ExtenderData
  Implements IComparable(Of ExtenderData)

  Private ReadOnly _description As String
  Private ReadOnly _extender As IVBMigrationExtender
  Private ReadOnly _name As String
  Private ReadOnly _priority As Integer
  Private _enabled As Boolean

  Public Sub New(ByVal extender As IVBMigrationExtender, ByVal name As String, ByVal description As String, ByVal priority As Integer, ByVal enabled As Boolean)
    _extender = extender
    _name = name
    _description = description
    _priority = priority
    _enabled = enabled
  End Sub

  ''' <summary>
  ''' Negating the ascending comparison reverses the order: with priorities 10 and 5, the entry with
  ''' 10 gets -1 and sorts first. Equal priorities give 0, and List.Sort is not stable, so their
  ''' relative order is not guaranteed.
  ''' </summary>
  Public Function CompareTo(ByVal other As ExtenderData) As Integer Implements IComparable(Of ExtenderData).CompareTo
    ' Ordenar da extensão mais prioritária para a menos prioritária.
    Return -Me.Priority.CompareTo(other.Priority)
  End Function

  Public ReadOnly Property Description As String
    Get
      Return _description
    End Get
  End Property

  Public Property Enabled As Boolean
    Get
      Return _enabled
    End Get
    Set(ByVal value As Boolean)
      _enabled = value
    End Set
  End Property

  Friend ReadOnly Property Extender As IVBMigrationExtender
    Get
      Return _extender
    End Get
  End Property

  Public ReadOnly Property Name As String
    Get
      Return _name
    End Get
  End Property

  Public ReadOnly Property Priority As Integer
    Get
      Return _priority
    End Get
  End Property
End Class
