' Shared base for the per-control support classes, which adjust a parsed VB6 component's
' properties and emit designer code for it. The Object-typed overrides of ParseProperties,
' GeneratePropertyCode and GenerateEpilogueCode cast their argument to ControlSupportInfo and
' forward it to typed overloads. Subclasses override those typed overloads; the base versions
' return Nothing or an empty string. The protected helpers turn a date property into a Date
' constructor expression, turn form client coordinates into pixel Location and ClientSize code,
' add scale properties to ExcludedProperties, and send warnings to the owning solution. Every
' helper changes the component's Properties or ExcludedProperties in place.
Imports System.Drawing.Drawing2D
Imports VBLibrary
Imports VBLibrary.VBRUN

Namespace Support
Public MustInherit Class VB6ControlSupportBase
    Inherits VB6ObjectSupportBase

    ''' <summary>
    ''' Reads the property as a Double, with 0.0 when it is absent. A nonzero value is removed from
    ''' Properties and returned as a New Date(...) expression built from its year through second.
    ''' Zero, or a value DoubleToDate6 cannot convert, yields an empty string. Removal happens
    ''' before conversion, so a failed conversion still drops the property.
    ''' </summary>
    Protected Function ConvertDateProperty(info As ControlSupportInfo, propertyName As String) As String
        Dim dt = info.Component.GetPropertyValue(Of Double)(propertyName, 0.0)

        If dt <> 0.0 Then
            info.Component.Properties.Remove(propertyName)

            Try ' Pode ser um valor double qualquer; não necessariamente uma data válida.
                Dim dt2 = VB6Support.DoubleToDate6(dt)
                Return OutputCode.FormatCode("New Date(§0, §1, §2, §3, §4, §5)", dt2.Year, dt2.Month, dt2.Day, dt2.Hour, dt2.Minute, dt2.Second)
            Catch
            End Try
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Subtracts a border offset, chosen by the form's BorderStyle, from the pixel left and top.
    ''' BorderStyle defaults to vbSizable when it is unset. A style not listed below leaves both
    ''' offsets at 0, so the position is unchanged.
    ''' </summary>
    Private Sub FixLocationAndSize(comp As VBComponent, ByRef left As Integer, ByRef top As Integer, ByRef width As Integer, ByRef height As Integer)
        Dim leftFix As Integer
        Dim topFix As Integer

        Select Case comp.GetPropertyValue("BorderStyle", FormBorderStyleConstants.vbSizable)
            Case FormBorderStyleConstants.vbFixedSingle
                leftFix = 3
                topFix = 25
            Case FormBorderStyleConstants.vbSizable
                leftFix = 8
                topFix = 30
            Case FormBorderStyleConstants.vbFixedToolWindow
                leftFix = 3
                topFix = 21
            Case FormBorderStyleConstants.vbSizableToolWindow
                leftFix = 8
                topFix = 26
        End Select

        ' Example: a vbFixedToolWindow form with a ClientLeft of 10 pixels gets a Location X of 7.
        left -= leftFix
        ' topFix moves the top, not the height. Example: a sizable form with ClientTop of 50
        ' pixels gets a Location Y of 20.
        top -= topFix
    End Sub

    ''' <summary>
    ''' Default: no epilogue code.
    ''' </summary>
    Public Overridable Overloads Function GenerateEpilogueCode(info As ControlSupportInfo) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' DirectCast throws InvalidCastException when info is not a ControlSupportInfo. Otherwise the
    ''' call goes to the typed overload a subclass may override.
    ''' </summary>
    Public Overrides Function GenerateEpilogueCode(info As Object) As String
        Return GenerateEpilogueCode(DirectCast(info, ControlSupportInfo))
    End Function

    Public Overridable Overloads Function GeneratePropertyCode(info As ControlSupportInfo) As String
        Return String.Empty
    End Function

    Public Overrides Function GeneratePropertyCode(info As Object) As String
        Return GeneratePropertyCode(DirectCast(info, ControlSupportInfo))
    End Function

    ''' <summary>
    ''' The warning goes to the solution of the project item behind the component's parent symbol.
    ''' When there is no such item, the warning is dropped without notice. msg and args pass through
    ''' unchanged.
    ''' </summary>
    Protected Sub LogWarning(info As ControlSupportInfo, category As ParserMessageCategory, msg As String, ParamArray args() As Object)
        Dim item = info.Component.Parent.Symbol.GetProjectItem
        If item IsNot Nothing Then item.Solution.LogWarning(category, msg, args)
    End Sub

    ''' <summary>
    ''' Nothing means no extra components were created. The ImageList support returns its companion
    ''' component here instead.
    ''' </summary>
    Public Overridable Overloads Function ParseProperties(info As ControlSupportInfo) As VBComponent()
        Return Nothing
    End Function

    Public Overrides Function ParseProperties(info As Object) As Object
        Return ParseProperties(DirectCast(info, ControlSupportInfo))
    End Function

    ''' <summary>
    ''' Each client value in twips is divided by its axis's twips-per-pixel ratio and rounded with
    ''' CInt, which uses banker's rounding on .5. Example: a ClientWidth of 4800 at 15 twips per
    ''' pixel gives 320. The four client properties are then added to ExcludedProperties. The result
    ''' is one Location line and one ClientSize line for CompRef.
    ''' </summary>
    Protected Function ProcessClientSize(info As ControlSupportInfo) As String
        Dim comp = info.Component

        Dim twipsPerPixelsX = TranslateHelpers.GetTwipsPerPixelsX()
        Dim twipsPerPixelsY = TranslateHelpers.GetTwipsPerPixelsY()

        Dim clientLeft = CInt(comp.GetPropertyValue("ClientLeft", 0.0!) / twipsPerPixelsX)
        Dim clientTop = CInt(comp.GetPropertyValue("ClientTop", 0.0!) / twipsPerPixelsY)
        Dim clientWidth = CInt(comp.GetPropertyValue("ClientWidth", 0.0!) / twipsPerPixelsX)
        Dim clientHeight = CInt(comp.GetPropertyValue("ClientHeight", 0.0!) / twipsPerPixelsY)

        ' Only the default form type gets the menu height (DeltaTop) and the border correction.
        ' Other NetTypes keep the plainly converted values.
        If comp.NetType Is ExternalObjectsHelpers.DefaultFormType Then
            clientHeight += comp.DeltaTop
            FixLocationAndSize(comp, clientLeft, clientTop, clientWidth, clientHeight)
        End If

        comp.ExcludedProperties.AddRange({"ClientLeft", "ClientTop", "ClientWidth", "ClientHeight"})
        Return OutputCode.FormatString("§t§t§0.Location = New System.Drawing.Point(§1, §2)§n§t§t§0.ClientSize = New System.Drawing.Size(§3, §4)§n",
                                       info.CompRef, clientLeft, clientTop, clientWidth, clientHeight)
    End Function

    ''' <summary>
    ''' ScaleMode defaults to 1 (vbTwips) when absent. With vbUser, nothing is excluded. With
    ''' vbTwips, ScaleMode itself and the four Scale* properties are excluded. Any other mode
    ''' excludes only the four Scale* properties and keeps ScaleMode.
    ''' </summary>
    Protected Sub ProcessScaleMode(info As ControlSupportInfo)
        Dim comp = info.Component
        Dim scaleMode As Integer = comp.GetPropertyValue("ScaleMode", 1)

        Select Case scaleMode
            Case ScaleModeConstants.vbUser
                Return
            Case ScaleModeConstants.vbTwips
                comp.ExcludedProperties.Add("ScaleMode")
            Case Else
        End Select
        comp.ExcludedProperties.AddRange({"ScaleWidth", "ScaleHeight", "ScaleLeft", "ScaleTop"})
    End Sub

End Class
End Namespace
