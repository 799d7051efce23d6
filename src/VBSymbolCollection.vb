' Keeps an ordered list of VBSymbol with lookup by name, where square brackets are stripped before
' names are compared. Name lookups scan from the end, so the most recently added match wins. The
' Add overload drops a symbol that has no statement when one with the same name and kind already
' exists. Clone, AddIfMissing and the name-based members all route through these shared lookup and
' Add rules.
Imports VBLibrary

#Region "VBSymbolCollection"
Public Class VBSymbolCollection
   Inherits List(Of VBSymbol)
   Implements ICloneable

   Public Sub New()
      MyBase.New()
   End Sub


   #Region "Methods"
   ''' <summary>
   ''' Symbols that carry a Statement are always appended. A statement-less symbol is skipped only
   ''' if the name lookup, which includes events, finds one of the same Kind.
   ''' </summary>
   Public Overloads Sub Add(ByVal value As VBSymbol)
      If value.Statement Is Nothing Then
         Dim symb As VBSymbol = Me(value.Name)
         If symb IsNot Nothing AndAlso symb.Kind = value.Kind Then
            Exit Sub
         End If
      End If
      MyBase.Add(value)
   End Sub

   ''' <summary>
   ''' Contains tests list equality, not names, so a value that passes here can still be dropped by
   ''' Add's name-and-kind check.
   ''' </summary>
   Public Sub AddIfMissing(ByVal value As VBSymbol)
      If Not Contains(value) Then Add(value)
   End Sub

   Public Function Clone() As VBSymbolCollection
      Return CType(ObjectClone(), VBSymbolCollection)
   End Function

   Public Function ContainsKey(ByVal name As String) As Boolean
      Return GetIndexOfName(name, True) >= 0
   End Function

   ''' <summary>
   ''' Tries the bare prefix first, then prefix2 through prefix999; a suffix of 1 is never produced.
   ''' For example, with "x" and "x2" taken, the result is "x3". Returns Nothing once all 999 are
   ''' used.
   ''' </summary>
   Public Function GetAvailableName(ByVal prefix As String) As String
      If Me(prefix) Is Nothing Then Return prefix
      For i As Integer = 2 To 999
         Dim iter As String = prefix & i.ToString()
         If Me(iter) Is Nothing Then Return iter
      Next
      Return Nothing
   End Function

   ''' <summary>
   ''' Scans backwards so later entries shadow earlier ones with the same name. Returns -1 when
   ''' nothing matches.
   ''' </summary>
   Private Function GetIndexOfName(ByVal name As String, ByVal includeEvents As Boolean) As Integer
      name = NormalizeName(name)
      For index As Integer = Count - 1 To 0 Step -1
         If GetIndexOfNameTestItem(index, name, includeEvents) Then
            Return index
         End If
      Next
      Return -1
   End Function

   ''' <summary>
   ''' When includeEvents is False, event symbols never match. Both sides are bracket-stripped, so
   ''' "[Name]" matches "Name".
   ''' </summary>
   Private Function GetIndexOfNameTestItem(ByVal index As Integer, ByVal name As String, ByVal includeEvents As Boolean) As Boolean
      Dim symb As VBSymbol = Me(index)
      Return ((includeEvents OrElse (symb.Kind <> SymbolKind.Event)) AndAlso EqualStrings(name, NormalizeName(symb.Name)))
   End Function

   Public Function GetNameList() As String
      Dim sb As New System.Text.StringBuilder
      For Each symb In Me
         If sb.Length > 0 Then sb.Append(", ")
         sb.Append(symb.Name)
      Next
      Return sb.ToString
   End Function

   ''' <summary>
   ''' True as soon as one symbol lacks the ByVal modifier; an empty collection gives False.
   ''' </summary>
   Public Function HasByrefSymbols() As Boolean
      For Each symb In Me
         If Not symb.TestModifiers(SymbolModifiers.ByVal) Then Return True
      Next
      Return False
   End Function

   ''' <summary>
   ''' Compares position by position. When prjItem is given, EvalTypeSymbol runs on both arguments
   ''' first, which may change their TypeSymbol. A ByVal mismatch is always unequal. Type symbols
   ''' that differ by reference are tolerated when ignoreEnums pairs an enum with Integer or Long,
   ''' or an external Object faces a Variant. Otherwise the result becomes False only where
   ''' IsStdPicture differs.
   ''' </summary>
   Public Function IsEqual(ByVal obj As Object, ByVal prjItem As VBProjectItem, Optional ByVal ignoreEnums As Boolean = False) As Boolean
      Dim sc As VBSymbolCollection = TryCast(obj, VBSymbolCollection)
      If sc Is Nothing Then
         Return MyBase.Equals(obj)
      ElseIf Me.Count <> sc.Count Then
         Return False
      Else
         For index As Integer = 0 To Me.Count - 1
            Dim arg1 As VBSymbol = Me(index)
            Dim arg2 As VBSymbol = sc(index)
            If prjItem IsNot Nothing Then
               arg1.EvalTypeSymbol(prjItem)
               arg2.EvalTypeSymbol(prjItem)
            End If
            If arg1.TestModifiers(SymbolModifiers.ByVal) <> arg2.TestModifiers(SymbolModifiers.ByVal) Then
               Return False
            End If
            Dim typeSymb1 As VBSymbol = arg1.TypeSymbol
            Dim typeSymb2 As VBSymbol = arg2.TypeSymbol
            If typeSymb1 IsNot typeSymb2 Then
               If Not ignoreEnums OrElse
                  typeSymb1.Kind <> SymbolKind.Enum OrElse
                  Not IsAnyOf(typeSymb2.Name, "Integer", "Long") Then
                  If Not ignoreEnums OrElse
                        typeSymb2.Kind <> SymbolKind.Enum OrElse
                        Not IsAnyOf(typeSymb1.Name, "Integer", "Long") Then
                     If Not (arg1.IsExternal AndAlso
                             IsAnyOf(typeSymb1.Name, "Object") AndAlso
                             IsAnyOf(typeSymb2.Name, "Variant")) Then
                        If Not (arg2.IsExternal AndAlso
                                IsAnyOf(typeSymb2.Name, "Object") AndAlso
                                IsAnyOf(typeSymb1.Name, "Variant")) Then
                           If (arg1.IsStdPicture <> arg2.IsStdPicture) Then
                              Return False
                           End If
                        End If
                     End If
                  End If
               End If
            End If
         Next
         Return True
      End If
   End Function

   Private Function NormalizeName(ByVal name As String) As String
      Return DeleteDelimiters(name, "["c, "]"c)
   End Function

   ''' <summary>
   ''' Each item is cloned and passed through Add, so statement-less duplicates with the same name
   ''' and kind collapse in the copy.
   ''' </summary>
   Private Function ObjectClone() As Object Implements ICloneable.Clone
      Dim list As New VBSymbolCollection
      For Each item As VBSymbol In Me
         list.Add(item.Clone)
      Next
      Return list
   End Function

   ''' <summary>
   ''' Unlike Item and ContainsKey, this lookup skips event symbols. On a miss it leaves symbol
   ''' untouched.
   ''' </summary>
   Public Function TryGetValue(ByVal name As String, ByRef symbol As VBSymbol) As Boolean
      Dim index As Integer = GetIndexOfName(name, False)
      If index >= 0 Then
         symbol = Me(index)
         Return True
      End If
      Return False
   End Function
   #End Region

   #Region "Properties"
   ''' <summary>
   ''' Includes events in the search and returns Nothing instead of throwing when the name is
   ''' absent.
   ''' </summary>
   Default Public Overloads ReadOnly Property Item(ByVal name As String) As VBSymbol
      Get
         Dim index As Integer = GetIndexOfName(name, True)
         If index >= 0 Then
            Return Me(index)
         End If
         Return Nothing
      End Get
   End Property
   #End Region

End Class
#End Region
