Option Strict Off
Option Explicit On

Imports VBLibrary
Imports VBLibrary.Framework

Namespace Support
    <VB6ControlSupport(GetType(VB6TreeView))> _
    Public Class VB6TreeView_Support
        Inherits VB6ControlSupportBase

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Updates info.Component in place: Indentation and Checkboxes are always written back,
        ''' with 1000 and False used when missing.
        ''' </summary>
        Public Overrides Function ParseProperties(ByVal info As ControlSupportInfo) As VBComponent()

            Dim comp As VBComponent = info.Component

            ' get the indentation
            Dim indentation As Single = comp.GetPropertyValue(Of Integer)("Indentation", 1000)
            ' The Integer is converted to Single, so fractions are kept: the default 1000 becomes
            ' about 566.89 here.
            indentation = indentation / 1.764F

            ' Rescales by VB6Utils.UnitToPixelRatio(1, True) before overwriting the stored value.
            indentation = indentation / VB6Utils.UnitToPixelRatio(1, True)
            comp.SetProperty("Indentation", indentation)

            ' Checkboxes 
            comp.SetProperty("Checkboxes", comp.GetPropertyValue(Of Boolean)("Checkboxes", False))

            ' No companion components are created, so Nothing is returned.
            Return Nothing

        End Function

    End Class
End Namespace
