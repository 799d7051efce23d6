Imports VBLibrary

#Region "VBSymbols"
''' <summary>
''' Shared tables of VB6 data types, operators and constants used during translation, plus helpers
''' for scope and warning-free lookups.
''' </summary>
Public NotInheritable Class VBSymbols

   ''' <summary>
   ''' Any maps to Object, like Variant, Object and IUnknown.
   ''' </summary>
   Friend Shared ReadOnly VB6Any As New VBSymbol("Any", SymbolKind.PrimitiveType, GetType(Object))
   ''' <summary>
   ''' Indicates a variable holding logical values (in VB.NET: boolean).
   ''' </summary>
   Friend Shared ReadOnly VB6Boolean As New VBSymbol("Boolean", SymbolKind.PrimitiveType, GetType(Boolean))
   ''' <summary>
   ''' Indicates a variable holding a small integral value (in VB.NET: byte).
   ''' </summary>
   Friend Shared ReadOnly VB6Byte As New VBSymbol("Byte", SymbolKind.PrimitiveType, GetType(Byte))
   ''' <summary>
   ''' Indicates a variable holding fixed point values (in VB.NET: decimal).
   ''' </summary>
   Friend Shared ReadOnly VB6Currency As New VBSymbol("Currency", SymbolKind.PrimitiveType, GetType(Decimal))
   ''' <summary>
   ''' Indicates a variable holding date or time values (in VB.NET: datetime).
   ''' </summary>
   Friend Shared ReadOnly VB6Date As New VBSymbol("Date", SymbolKind.PrimitiveType, GetType(Date))
   ''' <summary>
   ''' Indicates a variable holding double-precision floating point values (in VB.NET: Double).
   ''' </summary>
   Friend Shared ReadOnly VB6Double As New VBSymbol("Double", SymbolKind.PrimitiveType, GetType(Double))
   ''' <summary>
   ''' Indicates a variable holding a string of fixed length (in VB.NET : VB6FixedString).
   ''' </summary>
   Friend Shared ReadOnly VB6FixedString As New VBSymbol("String*", SymbolKind.PrimitiveType, GetType(VB6FixedString))
   ''' <summary>
   ''' Indicates a variable holding small and ordinary integral values (in VB.NET: Short).
   ''' </summary>
   Friend Shared ReadOnly VB6Integer As New VBSymbol("Integer", SymbolKind.PrimitiveType, GetType(Short))
   ''' <summary>
   ''' Predefined data type is converted (only) as method's argument type (in VB.NET: Object).
   ''' </summary>
   Friend Shared ReadOnly VB6IUnknown As New VBSymbol("IUnknown", SymbolKind.PrimitiveType, GetType(Object))
   ''' <summary>
   ''' Indicates a variable holding normal integral values (in VB.NET: Integer).
   ''' </summary>
   Friend Shared ReadOnly VB6Long As New VBSymbol("Long", SymbolKind.PrimitiveType, GetType(Int32))
   ''' <summary>
   ''' Indicates a variable holding a dynamically typed reference value (translated in VB.NET as Object).
   ''' </summary>
   Friend Shared ReadOnly VB6Object As New VBSymbol("Object", SymbolKind.PrimitiveType, GetType(Object))
   ''' <summary>
   ''' Indicates a variable holding single-precision floating point values (in VB.NET: Single).
   ''' </summary>
   Friend Shared ReadOnly VB6Single As New VBSymbol("Single", SymbolKind.PrimitiveType, GetType(Single))
   ''' <summary>
   ''' Indicates a variable holding text (indicated with "elaboration") (in VB.NET: string).
   ''' </summary>
   Friend Shared ReadOnly VB6String As New VBSymbol("String", SymbolKind.PrimitiveType, GetType(String))
   ''' <summary>
   ''' Indicates a variable holding dynamically typed values (in VB.NET: variant).
   ''' </summary>
   Friend Shared ReadOnly VB6Variant As New VBSymbol("Variant", SymbolKind.PrimitiveType, GetType(Object))

   ''' <summary>
   ''' Symbol associated to the ">=" operator.
   ''' </summary>
   ''' <see cref="LanguageOperators"/>
   Public Shared ReadOnly BooleanOperator As VBSymbol
   ''' <summary>
   ''' Symbol associated to the concatenation operator ("&amp;").
   ''' </summary>
   ''' <see cref="LanguageOperators"/>
   Public Shared ReadOnly ConcatenationOperator As VBSymbol
   ''' <summary>
   ''' Symbol associated to the member access operator (".").
   ''' </summary>
   ''' <see cref="LanguageOperators"/>
   Public Shared ReadOnly DotSymbol As VBSymbol
   ''' <summary>
   ''' Indicates a generic unnamed statement.
   ''' </summary>
   ''' <remarks>
   ''' Commonly utilized in source processor.
   ''' </remarks>
   Public Shared ReadOnly EmptySymbol As New VBSymbol(String.Empty, SymbolKind.Literal, String.Empty)
   ''' <summary>
   ''' Maps names of language operators with the respective symbols.
   ''' </summary>
   Public Shared ReadOnly LanguageOperators As New StringDictionary(Of VBSymbol)
   ''' <summary>
   ''' Symbol associated to MissingValue constant (used to represent the absence of optional arguments in VB.NET).
   ''' </summary>
   ''' <see cref="LanguageOperators"/>
   Public Shared ReadOnly MissingValueSymbol As VBSymbol
   ''' <summary>
   ''' Symbol associated to the named argument operator (":=").
   ''' </summary>
   ''' <see cref="LanguageOperators"/>
   Public Shared ReadOnly NamedArgument As VBSymbol
   ''' <summary>
   ''' Maps names of basic language data and return types with the respective symbols.
   ''' </summary>
   Public Shared ReadOnly PrimitiveTypes As New StringDictionary(Of VBSymbol)
   ''' <summary>
   ''' Symbol associated to the VB.NET addition operator.
   ''' </summary>
   ''' <see cref="LanguageOperators"/>
   ''' <remarks>
   ''' This symbol doesn't exist in VB legacy. It is used to translate the uses of augmented addition assignments (+=).
   ''' </remarks>
   Public Shared ReadOnly SurelyAdditionSymbol As New VBSymbol("++", SymbolKind.BinaryOperator)
   ''' <summary>
   ''' Symbol designed for the generic and undefined data type.
   ''' </summary>
   ''' <remarks>
   ''' This symbol should be not translated and it is used for particular statement.
   ''' </remarks>
   Public Shared ReadOnly VoidSymbol As New VBSymbol("void", SymbolKind.PrimitiveType)
   ''' <summary>
   ''' Indicates the "With" scope in member access.
   ''' </summary>
   Public Shared ReadOnly WithSymbol As New VBSymbol(String.Empty, SymbolKind.WithOperator, String.Empty)

   ''' <summary>
   ''' Private so that no instance is created; every member is Shared.
   ''' </summary>
   Private Sub New()
   End Sub

   ''' <summary>
   ''' Shared field initializers run before this body, so PrimitiveTypes and LanguageOperators
   ''' already exist when filled here.
   ''' </summary>
   Shared Sub New()
      For Each symb In {VB6Byte, VB6Boolean, VB6Integer, VB6Long, VB6Single, VB6Double, VB6Currency, VB6Date, VB6String, VB6Object, VB6Variant, VB6IUnknown, VB6Any, VB6FixedString}
         ' Keys are lower-cased, e.g. "String*" is stored as "string*", so lookups must pass
         ' lower-case names.
         PrimitiveTypes.Add(symb.Name.ToLower, symb)
      Next
      ' The numeric argument ranks operators in VB order: ^ (30) above * / \ Mod (20), above + -
      ' (18), above &amp; Like (12), comparisons (10), Not (8), And (7), Or Xor (6), Imp Eqv (4).
      For Each symb In {
         New VBSymbol("^", SymbolKind.BinaryOperator, 30, GetType(Double)),
         New VBSymbol("*", SymbolKind.BinaryOperator, 20, GetType(Double)),
         New VBSymbol("/", SymbolKind.BinaryOperator, 20, GetType(Double)),
         New VBSymbol("\", SymbolKind.BinaryOperator, 20, GetType(Integer)),
         New VBSymbol("mod", SymbolKind.BinaryOperator, 20, GetType(Double)),
         New VBSymbol("+", SymbolKind.BinaryOperator, 18, GetType(Double)),
         New VBSymbol("-", SymbolKind.BinaryOperator, 18, GetType(Double)),
         New VBSymbol("&", SymbolKind.BinaryOperator, 12, GetType(String)),
         New VBSymbol("like", SymbolKind.BinaryOperator, 12, GetType(Boolean)),
         New VBSymbol("is", SymbolKind.BinaryOperator, 10, GetType(Boolean)),
         New VBSymbol("=", SymbolKind.BinaryOperator, 10, GetType(Boolean)),
         New VBSymbol("<>", SymbolKind.BinaryOperator, 10, GetType(Boolean)),
         New VBSymbol("<", SymbolKind.BinaryOperator, 10, GetType(Boolean)),
         New VBSymbol("<=", SymbolKind.BinaryOperator, 10, GetType(Boolean)),
         New VBSymbol(">", SymbolKind.BinaryOperator, 10, GetType(Boolean)),
         New VBSymbol(">=", SymbolKind.BinaryOperator, 10, GetType(Boolean)),
         New VBSymbol("not", SymbolKind.UnaryOperator, 8, GetType(Int32)),
         New VBSymbol("and", SymbolKind.BinaryOperator, 7, GetType(Int32)),
         New VBSymbol("or", SymbolKind.BinaryOperator, 6, GetType(Int32)),
         New VBSymbol("xor", SymbolKind.BinaryOperator, 6, GetType(Int32)),
         New VBSymbol("imp", SymbolKind.BinaryOperator, 4, GetType(Boolean)),
         New VBSymbol("eqv", SymbolKind.BinaryOperator, 4, GetType(Boolean)),
         New VBSymbol("typeof", SymbolKind.BinaryOperator, 30, GetType(Boolean)),
         New VBSymbol("addressof", SymbolKind.UnaryOperator, 30, GetType(Int32)),
         New VBSymbol("new", SymbolKind.UnaryOperator, 30, GetType(Object)),
         New VBSymbol("byval", SymbolKind.UnaryOperator, 8, GetType(Int32)),
         New VBSymbol("(", SymbolKind.UnaryOperator, -1),
         New VBSymbol(")", SymbolKind.BinaryOperator, -1),
         New VBSymbol(",", SymbolKind.UnaryOperator, -1),
         New VBSymbol(".", SymbolKind.BinaryOperator, 50),
         New VBSymbol("!", SymbolKind.BinaryOperator, 50),
         New VBSymbol("+§", SymbolKind.UnaryOperator, 40, GetType(Double)),
         New VBSymbol("-§", SymbolKind.UnaryOperator, 40, GetType(Double)),
         New VBSymbol("=§", SymbolKind.BinaryOperator, -1, Nothing),
         New VBSymbol("start§", SymbolKind.BinaryOperator, -2),
         New VBSymbol("end§", SymbolKind.BinaryOperator, -1),
         New VBSymbol(":=", SymbolKind.BinaryOperator, 1),
         New VBSymbol("MissingValue6", SymbolKind.Const, Nothing, GetType(Object)),
         New VBSymbol(" ", SymbolKind.Const, Nothing, GetType(Object)),
         New VBSymbol("Nothing", SymbolKind.Literal),
         New VBSymbol("True", SymbolKind.Literal, True, GetType(Boolean)),
         New VBSymbol("False", SymbolKind.Literal, False, GetType(Boolean)),
         New VBSymbol("SPC(0)", SymbolKind.Literal, False, GetType(String))
      }
         ' Lower-casing makes "MissingValue6" reachable only as "missingvalue6", as used below.
         LanguageOperators.Add(symb.Name.ToLower, symb)
      Next

      ' These fields have no initializer; they must be read from the table after the loop has
      ' filled it.
      BooleanOperator = LanguageOperators(">=")
      ConcatenationOperator = LanguageOperators("&")
      DotSymbol = LanguageOperators(".")
      MissingValueSymbol = LanguageOperators("missingvalue6")
      NamedArgument = LanguageOperators(":=")

      ' Gives the augmented addition symbol the same Double result type as "+".
      SurelyAdditionSymbol.TypeSymbol = VB6Double
   End Sub

   #Region "Methods"
   ''' <summary>
   ''' Reads a Shared field; an instance field or a failing read falls back to a default picked by
   ''' type name.
   ''' </summary>
   Public Shared Function GetConstantValue(ByVal fi As Reflection.FieldInfo, ByVal fieldType As Type) As Object
      Try
         Return fi.GetValue(Nothing)
      Catch
         ' Numeric types get zero of the field's own type, e.g. Convert.ChangeType(0,
         ' GetType(Short)) returns a Short 0.
         Select Case fieldType.FullName
            Case "System.Byte", "System.Int16", "System.Int32", "System.Single", "System.Double", "System.Decimal"
               Return Convert.ChangeType(0, fieldType) 'Particolarmente preciso ma a volte può servire !

            Case "System.DateTime"
               Return New Date 'Default(Date)

            Case "System.String"
               Return String.Empty

            ' Any type not listed, Boolean included, yields Nothing.
            Case Else
               Return Nothing
         End Select
      End Try
   End Function

   ''' <summary>
   ''' The trailing space lets the result be prefixed directly to a declaration; None yields no
   ''' modifier at all.
   ''' </summary>
   Public Shared Function GetScopeText(ByVal scope As SymbolScope) As String
      Select Case scope
         Case SymbolScope.Public
            Return "Public "
         Case SymbolScope.Friend
            Return "Friend "
         Case SymbolScope.Private
            Return "Private "
         Case Else
            Return String.Empty
      End Select
   End Function

   ''' <summary>
   ''' None counts as absent, not as the lowest scope, e.g. (None, Private) gives Private; otherwise
   ''' Public beats Friend beats Private.
   ''' </summary>
   Public Shared Function HigherVisibilityScope(ByVal scope1 As SymbolScope, ByVal scope2 As SymbolScope) As SymbolScope
      If scope1 = SymbolScope.None Then Return scope2
      If scope2 = SymbolScope.None Then Return scope1
      If scope1 = SymbolScope.Public OrElse scope2 = SymbolScope.Public Then Return SymbolScope.Public
      If scope1 = SymbolScope.Friend OrElse scope2 = SymbolScope.Friend Then Return SymbolScope.Friend
      Return SymbolScope.Private
   End Function

   ''' <summary>
   ''' Nothing counts as absent, so two Nothing arguments return Nothing; on equal scope symb1 wins.
   ''' </summary>
   Public Shared Function HigherVisibilitySymbol(ByVal symb1 As VBSymbol, ByVal symb2 As VBSymbol) As VBSymbol
      If (symb1 Is Nothing) Then
         Return symb2
      ElseIf (symb2 Is Nothing) Then
         Return symb1
      ElseIf (symb1.Scope = SymbolScope.Public) Then
         Return symb1
      ElseIf (symb2.Scope = SymbolScope.Public) Then
         Return symb2
      ElseIf (symb1.Scope = SymbolScope.Friend) Then
         Return symb1
      ElseIf (symb2.Scope = SymbolScope.Friend) Then
         Return symb2
      Else
         Return symb1
      End If
   End Function

   ''' <summary>
   ''' Case and surrounding blanks are ignored; any other text, empty included, yields None.
   ''' </summary>
   Public Shared Function ParseScope(ByVal text As String) As SymbolScope
      Select Case text.Trim.ToLower
         Case "public"
            Return SymbolScope.Public
         Case "friend"
            Return SymbolScope.Friend
         Case "private"
            Return SymbolScope.Private
         Case Else
            Return SymbolScope.None
      End Select
   End Function

   ''' <summary>
   ''' True only for these names; any other type name counts as early bound.
   ''' </summary>
   Public Shared Function TypeSupportsLateBinding(ByVal typeName As String) As Boolean
      Return IsAnyOf(typeName, "Object", "Variant", "Form", "MDIForm", "Control", "VB6Variant")
   End Function
   #End Region

End Class
#End Region
