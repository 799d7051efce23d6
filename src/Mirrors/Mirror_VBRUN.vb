Imports VBLibrary

Namespace Mirrors
''' <summary>
''' Licenses always returns Nothing. AsyncProperty maps VBRUN.AsyncProperty to Object.
''' </summary>
Public Class Mirror_VBRUN

    'PLEASE, WHOEVER PORTS THIS TO NET, DELETE THIS CONSTRUCT!! EVERYTHING MUST BE EXPLICITLY CONVERTED!!
    <VB6Translate("Licenses6")>
    Public Shared ReadOnly Property Licenses As VBLibrary.VB6Licenses
        Get
            Return Nothing
        End Get
    End Property

    <VB6Object("VBRUN.AsyncProperty")>
    <VB6Translate("Object")>
    Public Class AsyncProperty
    End Class
End Class
End Namespace
