' Single-typed forms of Choose, IIf and Switch, mapped to the same targets as the Object-typed
' versions in Interaction: Choose, If and VB.Switch. Because numeric values are typed Single here,
' these entries return a number where the Interaction versions return Object. Switch still takes
' Object values and only its return type is Single.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA._ScalarFunctions")>
        Public Class _ScalarFunctions
            ''' <summary>
            ''' Index is Integer, value1 is required and value2 to value20 default to 0, so at most
            ''' twenty choices fit. Unlike Interaction.Choose, there is no ParamArray for more.
            ''' </summary>
            <VB6TranslateAttribute("Choose")>
            Public Shared Function Scalar_Choose(ByVal index As Integer, ByVal value1 As Single, Optional ByVal value2 As Single = 0, Optional ByVal value3 As Single = 0, Optional ByVal value4 As Single = 0, Optional ByVal value5 As Single = 0, Optional ByVal value6 As Single = 0, Optional ByVal value7 As Single = 0, Optional ByVal value8 As Single = 0, Optional ByVal value9 As Single = 0, Optional ByVal value10 As Single = 0, Optional ByVal value11 As Single = 0, Optional ByVal value12 As Single = 0, Optional ByVal value13 As Single = 0, Optional ByVal value14 As Single = 0, Optional ByVal value15 As Single = 0, Optional ByVal value16 As Single = 0, Optional ByVal value17 As Single = 0, Optional ByVal value18 As Single = 0, Optional ByVal value19 As Single = 0, Optional ByVal value20 As Single = 0) As Single
                Return 0
            End Function
            ''' <summary>
            ''' Maps to If, as Interaction.IIf does, while the typed IIf overloads in _SpecialCases
            ''' map to IIf.
            ''' </summary>
            <VB6TranslateAttribute("If")>
            Public Shared Function Scalar_IIf(ByVal [expression] As Boolean, ByVal trueValue As Single, ByVal falseValue As Single) As Single
                Return 0
            End Function

            ''' <summary>
            ''' Same twenty test and value pairs plus ParamArray as Interaction.Switch, but the
            ''' declared result is Single.
            ''' </summary>
            <VB6TranslateAttribute("VB.Switch")>
            Public Shared Function Scalar_Switch(ByVal test1 As Boolean, ByVal value1 As Object, ByVal test2 As Boolean, ByVal value2 As Object, ByVal test3 As Boolean, ByVal value3 As Object, ByVal test4 As Boolean, ByVal value4 As Object, ByVal test5 As Boolean, ByVal value5 As Object, ByVal test6 As Boolean, ByVal value6 As Object, ByVal test7 As Boolean, ByVal value7 As Object, ByVal test8 As Boolean, ByVal value8 As Object, ByVal test9 As Boolean, ByVal value9 As Object, ByVal test10 As Boolean, ByVal value10 As Object, ByVal test11 As Boolean, ByVal value11 As Object, ByVal test12 As Boolean, ByVal value12 As Object, ByVal test13 As Boolean, ByVal value13 As Object, ByVal test14 As Boolean, ByVal value14 As Object, ByVal test15 As Boolean, ByVal value15 As Object, ByVal test16 As Boolean, ByVal value16 As Object, ByVal test17 As Boolean, ByVal value17 As Object, ByVal test18 As Boolean, ByVal value18 As Object, ByVal test19 As Boolean, ByVal value19 As Object, ByVal test20 As Boolean, ByVal value20 As Object, ByVal ParamArray args() As Object) As Single
                Return 0
            End Function
        End Class
    End Class
End Namespace
