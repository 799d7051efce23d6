' Mirrors VBA.Math as shared functions on Double. VB6 names that differ from System.Math (Atn,
' Sgn, Sqr) translate to the .NET spellings Math.Atan, Math.Sign and Math.Sqrt. Abs and Round
' instead map to 6-suffixed targets, and Randomize and Rnd keep their names.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA.Math")>
        Public Class Math
            ''' <summary>
            ''' Abs maps to Abs6, not Math.Abs, unlike the trigonometric functions below.
            ''' </summary>
            <VB6TranslateAttribute("Abs6")>
            Public Shared Function Abs(ByVal Number As Double) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("Math.Atan")>
            Public Shared Function Atn(ByVal Number As Double) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("Math.Cos")>
            Public Shared Function Cos(ByVal Number As Double) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("Math.Exp")>
            Public Shared Function Exp(ByVal Number As Double) As Double
                Return 0
            End Function
            ''' <summary>
            ''' Log translates to Math.Log, the natural logarithm in both VB6 and .NET.
            ''' </summary>
            <VB6TranslateAttribute("Math.Log")>
            Public Shared Function Log(ByVal Number As Double) As Double
                Return 0
            End Function

            ''' <summary>
            ''' Randomize and Rnd both take an optional Double that defaults to 0, and Rnd returns
            ''' Single.
            ''' </summary>
            <VB6TranslateAttribute("Randomize")>
            Public Shared Sub Randomize(Optional ByVal number As Double = 0)
            End Sub

            <VB6TranslateAttribute("Rnd")>
            Public Shared Function Rnd(Optional ByVal number As Double = 0) As System.Single
                Return 0
            End Function
            ''' <summary>
            ''' Round maps to Round6 rather than Math.Round; NumDigitsAfterDecimal defaults to 0.
            ''' </summary>
            <VB6TranslateAttribute("Round6")>
            Public Shared Function Round(ByVal Number As Double, Optional ByVal NumDigitsAfterDecimal As Integer = 0) As Double
                Return 0
            End Function

            ''' <summary>
            ''' Sgn is declared to return Int64 while taking a Double.
            ''' </summary>
            <VB6TranslateAttribute("Math.Sign")>
            Public Shared Function Sgn(ByVal Number As Double) As Int64
                Return 0
            End Function
            <VB6TranslateAttribute("Math.Sin")>
            Public Shared Function Sin(ByVal [Number] As Double) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("Math.Sqrt")>
            Public Shared Function Sqr(ByVal Number As Double) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("Math.Tan")>
            Public Shared Function Tan(ByVal Number As Double) As Double
                Return 0
            End Function
        End Class
    End Class
End Namespace
