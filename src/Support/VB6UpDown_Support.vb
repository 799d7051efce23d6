' Emits the code that attaches an up-down control to its buddy control, after adjusting the
' component's properties.
Option Strict Off
Option Explicit On

Imports VBMigration.Functions
Imports VBLibrary
Imports VBLibrary.Framework

Namespace Support
    <VB6ControlSupport(GetType(VB6UpDown))> _
    Public Class VB6UpDown_Support
        Inherits VB6ControlSupportBase

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
            Dim comp As VBComponent = info.Component

            Dim propertyCode As String = String.Empty

            ' A missing BuddyProperty, or one set to 0, is replaced by an empty string on comp.
            If comp.GetPropertyValue(Of String)("BuddyProperty", "0") = "0" Then
                comp.Properties.Item("BuddyProperty") = String.Empty
            End If

            ' buddy control
            Dim propertyValueStr As String = comp.GetPropertyValue(Of String)("BuddyControl", String.Empty)
            If propertyValueStr <> String.Empty Then
                propertyCode = FormatCode("§t§t§0.BuddyControl_ = §1§n", info.CompRef, VB6Utils.GetNetControlName(propertyValueStr))
            End If

            ' BuddyControl is excluded whether or not it was set, so only the emitted line above
            ' carries it.
            comp.ExcludedProperties.Add("BuddyControl")

            Return propertyCode
        End Function


    End Class
End Namespace
