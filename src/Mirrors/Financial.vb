' Mirrors VBA.Financial. Every function keeps its VB6 name as its translate target, so the entries
' differ only in signature. Rates, periods and amounts are Double, cash-flow series are Double(),
' and Due is a Double rather than an enum. The annuity functions FV, NPer, Pmt, PV and Rate share
' one set of quantities, and each omits the one it returns.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA.Financial")>
        Public Class Financial
            ''' <summary>
            ''' Factor is optional with 0 as its default; Period counts periods within Life.
            ''' </summary>
            <VB6TranslateAttribute("DDB")>
            Public Shared Function DDB(ByVal Cost As Double, ByVal Salvage As Double, ByVal Life As Double, ByVal Period As Double, Optional ByVal Factor As Double = 0) As Double
                Return 0
            End Function
            ''' <summary>
            ''' FV takes Rate, NPer, Pmt, then optional PV and Due; NPer, Pmt and PV below each drop
            ''' their own quantity from this same list.
            ''' </summary>
            <VB6TranslateAttribute("FV")>
            Public Shared Function FV(ByVal Rate As Double, ByVal NPer As Double, ByVal Pmt As Double, Optional ByVal PV As Double = 0, Optional ByVal Due As Double = 0) As Double
                Return 0
            End Function
            ''' <summary>
            ''' IPmt and PPmt share an identical parameter list, with Per picking the period between
            ''' 1 and NPer.
            ''' </summary>
            <VB6TranslateAttribute("IPmt")>
            Public Shared Function IPmt(ByVal Rate As Double, ByVal Per As Double, ByVal NPer As Double, ByVal PV As Double, Optional ByVal FV As Double = 0, Optional ByVal Due As Double = 0) As Double
                Return 0
            End Function
            ''' <summary>
            ''' IRR takes the cash-flow array first with an optional Guess of 0, while NPV below
            ''' takes the rate first and the array second.
            ''' </summary>
            <VB6TranslateAttribute("IRR")>
            Public Shared Function IRR(ByVal ValueArray As Double(), Optional ByVal Guess As Double = 0) As Double
                Return 0
            End Function
            ''' <summary>
            ''' MIRR takes two separate rates, one for finance and one for reinvestment, and neither
            ''' is optional.
            ''' </summary>
            <VB6TranslateAttribute("MIRR")>
            Public Shared Function MIRR(ByVal ValueArray As Double(), ByVal FinanceRate As Double, ByVal ReinvestRate As Double) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("NPer")>
            Public Shared Function NPer(ByVal Rate As Double, ByVal Pmt As Double, ByVal PV As Double, Optional ByVal FV As Double = 0, Optional ByVal Due As Double = 0) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("NPV")>
            Public Shared Function NPV(ByVal Rate As Double, ByVal ValueArray As Double()) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("Pmt")>
            Public Shared Function Pmt(ByVal Rate As Double, ByVal NPer As Double, ByVal PV As Double, Optional ByVal FV As Double = 0, Optional ByVal Due As Double = 0) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("PPmt")>
            Public Shared Function PPmt(ByVal Rate As Double, ByVal Per As Double, ByVal NPer As Double, ByVal PV As Double, Optional ByVal FV As Double = 0, Optional ByVal Due As Double = 0) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("PV")>
            Public Shared Function PV(ByVal Rate As Double, ByVal NPer As Double, ByVal Pmt As Double, Optional ByVal FV As Double = 0, Optional ByVal Due As Double = 0) As Double
                Return 0
            End Function
            ''' <summary>
            ''' Rate takes the other four quantities plus Due and an optional Guess of 0, which
            ''' makes it the only annuity function with six parameters.
            ''' </summary>
            <VB6TranslateAttribute("Rate")>
            Public Shared Function Rate(ByVal NPer As Double, ByVal Pmt As Double, ByVal PV As Double, Optional ByVal FV As Double = 0, Optional ByVal Due As Double = 0, Optional ByVal Guess As Double = 0) As Double
                Return 0
            End Function
            ''' <summary>
            ''' SLN and SYD take Cost, Salvage and Life, and SYD adds the Period to evaluate.
            ''' </summary>
            <VB6TranslateAttribute("SLN")>
            Public Shared Function SLN(ByVal Cost As Double, ByVal Salvage As Double, ByVal Life As Double) As Double
                Return 0
            End Function
            <VB6TranslateAttribute("SYD")>
            Public Shared Function SYD(ByVal Cost As Double, ByVal Salvage As Double, ByVal Life As Double, ByVal Period As Double) As Double
                Return 0
            End Function

        End Class
    End Class
End Namespace
