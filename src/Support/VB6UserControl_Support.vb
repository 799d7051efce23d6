' Shared by UserControl, PropertyPage and UserDocument components. It adds client-size code only
' for a component without a parent and processes the scale mode in every case.
Option Strict Off
Option Explicit On
Imports VBMigration.Functions
Imports VBLibrary
Imports VBLibrary.Framework

Namespace Support
    <VB6ControlSupport(GetType(VB6UserControl))>
    <VB6ControlSupport(GetType(VB6PropertyPage))>
    <VB6ControlSupport(GetType(VB6UserDocument))>
    Public Class VB6UserControl_Support
        Inherits VB6ControlSupportBase

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String

            Dim comp As VBComponent = info.Component

            Dim propertyCode As String = String.Empty

            ' ClientSize - only do this if we are a UserControl - not a TabControl component
            If comp.Parent Is Nothing Then propertyCode += ProcessClientSize(info)

            ' Runs for every component and adds nothing to the returned code.
            ProcessScaleMode(info)

            Return propertyCode
        End Function

    End Class
End Namespace
