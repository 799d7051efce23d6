' Converts a tabbed container into one TabPage component per tab. ParseProperties computes a
' vertical offset from the tab height and creates the pages. It moves each child listed under
' Tab(n).Control(m) into its page, normalizes coordinates through AdjustLeftProperty, sends
' unlisted children to the first page, and finally empties the tab control's own Components list.
' Through its ByRef argument, AdjustLeftProperty also reports the first tab holding an unshifted
' control, which becomes the Tab property. GeneratePropertyCode separately writes ItemSize with a
' height derived from TabHeight.
Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6SSTab))>
Public Class VB6SSTab_Support
    Inherits VB6ControlSupportBase

    ''' <summary>
    ''' A Left below -50000 is moved back by adding 75000, so -74400 becomes 600, and the companion
    ''' gets the same value. A line is shifted on X1 and X2 instead. When neither shift applies and
    ''' no tab has been recorded yet, tabNdx is stored in selTabNdx. Every control then has deltaTop
    ''' subtracted from Top, or from Y1 and Y2 for a line.
    ''' </summary>
    Private Sub AdjustLeftProperty(ByRef ctrlComp As VBComponent, ByVal tabNdx As Integer, ByRef selTabNdx As Integer, ByVal deltaTop As Single)
        Try
            Dim xValue As Single = ctrlComp.GetPropertyValue("Left", 0.0F)
            If xValue < -50000 Then
                ctrlComp.SetProperty("Left", xValue + 75000)
                If ctrlComp.CompanionComponent IsNot Nothing Then ctrlComp.CompanionComponent.SetProperty("Left", xValue + 75000)
            ElseIf ctrlComp.TypeName = "VB.Line" AndAlso ctrlComp.GetPropertyValue("X1", 0.0F) < -50000 Then
                ' Handle both coordinates for a Line control
                ctrlComp.SetProperty("X1", ctrlComp.GetPropertyValue("X1", 0.0F) + 75000)
                ctrlComp.SetProperty("X2", ctrlComp.GetPropertyValue("X2", 0.0F) + 75000)
            ElseIf selTabNdx < 0 Then
                selTabNdx = tabNdx
            End If

            If Not ctrlComp.IsLineControl Then
                Dim yValue As Single = ctrlComp.GetPropertyValue("Top", 0.0F)
                ctrlComp.SetProperty("Top", yValue - deltaTop)
                If ctrlComp.CompanionComponent IsNot Nothing Then ctrlComp.CompanionComponent.SetProperty("Top", yValue - deltaTop)
            Else
                Dim yValue1 As Single = ctrlComp.GetPropertyValue("Y1", 0.0F)
                ctrlComp.SetProperty("Y1", yValue1 - deltaTop)
                Dim yValue2 As Single = ctrlComp.GetPropertyValue("Y2", 0.0F)
                ctrlComp.SetProperty("Y2", yValue2 - deltaTop)
            End If
        Catch
        End Try
    End Sub

    ' -----------------------
    ' Supported control
    ' -----------------------

    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        Dim tabComp As VBComponent = info.Component

        ' Set the ItemSize.Height value here, computed from the TabHeight value
        Dim tabHeightVal As Single = tabComp.GetPropertyValue("TabHeight", 520) / 1.76
        ' TabHeight defaults to 520, giving 520 / 1.76 ≈ 295.45 before the division by
        ' UnitToPixelRatio(1, True). The result is rounded by CInt and paired with a fixed width
        ' of 62.
        tabHeightVal /= UnitToPixelRatio(1, True)

        Return "§t§t§0.ItemSize = New System.Drawing.Size(62, §1)§n".FormatString(tabComp.NetName, CInt(tabHeightVal))
    End Function

    ' -----------------------
    ' Supported control
    ' -----------------------

    Public Overrides Function ParseProperties(ByVal info As ControlSupportInfo) As VBComponent()
        Dim sstComp As VBComponent = info.Component

        Dim addControls As New List(Of VBComponent)
        Dim removeProps As New List(Of String)
        Dim ctrlList As New List(Of VBComponent)

        Dim selTabIndex As Integer = -1
        Dim tabCount As Integer = sstComp.GetPropertyValue("Tabs", 3)

        ' The same TabHeight / 1.76 value used in GeneratePropertyCode is the starting offset for
        ' the children's vertical positions.
        Dim tabHeight As Single = sstComp.GetPropertyValue("TabHeight", 520) / 1.76
        Dim deltaTop As Single = 0.0F
        ' Only top orientation (0) computes an offset. Any other orientation leaves deltaTop at 0.
        If sstComp.GetPropertyValue("TabOrientation", 0) = 0 Then

            ' If we have a top orientation, see if we have extraneous pixels at the top.
            '   If so, we'll need to offset all of the child components' Top properties.
            deltaTop = tabHeight
            For Each cComp As VBComponent In sstComp.Components
                Dim compTopVal As Single = cComp.GetPropertyValue("Top", 0.0F)
                Dim compBottomVal As Single = compTopVal + cComp.GetPropertyValue("Height", 0.0F)
                If cComp.IsLineControl Then
                    compTopVal = cComp.GetPropertyValue("Y1", 0.0F)
                    compBottomVal = cComp.GetPropertyValue("Y2", 0.0F)
                End If

                ' A child that straddles the current offset lowers it to its own top. With the
                ' default 295.45, a child at Top 200 with Height 300 ends at 500 and sets deltaTop
                ' to 200. Later children are compared against the lowered value.
                If ((compTopVal - deltaTop) < 0.0F) AndAlso ((compBottomVal - deltaTop) > 0.0F) Then deltaTop = compTopVal
            Next
        End If

        ' Create tab pages for each defined tab and move each tab's controls into its page
        For tabNdx As Integer = 0 To tabCount - 1
            ' Pages are numbered from 0 and created with the tab control as their container.
            Dim pgComp As New VBComponent("§0_TabPage§1".FormatString(sstComp.NetName, tabNdx), GetType(TabPage), sstComp)
            addControls.Add(pgComp)
            Dim controlText As String = "TabCaption(§0)".FormatString(tabNdx)
            Dim propText As String = sstComp.GetPropertyValue(controlText, String.Empty)
            pgComp.Properties.Add("Text", FilterAmpersands(propText))
            pgComp.Properties.Add("BackColor", &H8000000F)

            Dim tabPrefix As String = "Tab(§0).".FormatString(tabNdx)

            ' Control indexes for each tab are visited from ControlCount - 1 down to 0. Each name
            ' is resolved among the tab control's children, and the child found is re-parented
            ' into the page and recorded in ctrlList.
            For ctlNdx As Integer = sstComp.GetPropertyValue(tabPrefix & "ControlCount", 0) - 1 To 0 Step -1
                controlText = tabPrefix & "Control(§0)".FormatString(ctlNdx)
                propText = sstComp.GetPropertyValue(controlText, String.Empty)

                If propText <> String.Empty Then
                    Dim ctrlComp As VBComponent = sstComp.GetChildComponent(propText, False)

                    If ctrlComp Is Nothing Then
                        ' A listed name without a matching child is skipped, apart from a
                        ' ConditionalBreak(1) check.
                        If ConditionalBreak(1) Then Stop
                    Else
                        ctrlComp.Container = pgComp
                        pgComp.Components.Add(ctrlComp)
                        ctrlList.Add(ctrlComp)
                        AdjustLeftProperty(ctrlComp, tabNdx, selTabIndex, deltaTop)
                    End If
                End If
            Next
        Next

        ' Children never named in any Tab(n).Control(m) entry are placed on the first page and
        ' adjusted as if they belonged to tab 0.
        If ctrlList.Count < sstComp.Components.Count Then
            Dim firstTab As VBComponent = addControls(0)
            For Each cComp As VBComponent In sstComp.Components
                ' Watch for stray controls outside any tab area
                If Not ctrlList.Contains(cComp) Then
                    cComp.Container = firstTab
                    AdjustLeftProperty(cComp, 0, selTabIndex, deltaTop)
                    firstTab.Components.Add(cComp)
                End If
            Next
        End If

        ' Tab is written only when some control needed no horizontal shift. Otherwise the property
        ' keeps its original value.
        If selTabIndex >= 0 Then sstComp.SetProperty("Tab", selTabIndex)

        ' Remove extraneous properties left behind
        sstComp.RemoveProperties(removeProps)
        ' Clearing the list leaves each child referenced only through its page's Components.
        sstComp.Components.Clear()

        ' Return the set of controls to add
        Return addControls.ToArray
    End Function

End Class
End Namespace
