' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' Raises the VB6 events that the forms, controls, menus and timers of this library declare when the
' WinForms event beneath each fires. Each handler below is named after the WinForms event it serves;
' it raises the VB6 event through the backing field the class declares for it, so the Handles clauses
' of converted code and the control arrays receive it, and it writes the ByRef arguments back.
Option Strict On

Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.ExceptionServices
Imports VBLibrary.VBRUN

Namespace VBLibrary

    Friend Module VB6Events
        ''' <summary>The form that Unload6 is closing: its QueryUnload gets vbFormCode.</summary>
        Friend ClosingByCode As Form
        ' How many forms and user controls are running their designer code: no event is raised meanwhile.
        Private _initializing As Integer
        Private ReadOnly _hooked As New ConditionalWeakTable(Of Object, Object)

        ''' <summary>
        ''' Follows ObjectIsInitializing of a form or user control. When it turns False, the designer
        ''' code has made the controls: the object and the components of its fields are hooked, and
        ''' True is returned, so that the caller runs its Initialize.
        ''' </summary>
        Friend Function SetInitializing(container As Object, value As Boolean) As Boolean
            _initializing += If(value, 1, -1)
            If value Then Return False
            Hook(container)
            For Each field As FieldInfo In container.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                Dim component = TryCast(field.GetValue(container), Component)
                If component IsNot Nothing Then Hook(component)
            Next
            Return True
        End Function

        ''' <summary>Adds the handlers below to the WinForms events of the same names; an object is hooked once.</summary>
        Friend Sub Hook(obj As Object)
            Dim seen As Object = Nothing
            If _hooked.TryGetValue(obj, seen) Then Return
            _hooked.Add(obj, Nothing)
            ' The events of the first framework class, which the library's Shadows events hide.
            Dim winType As Type = obj.GetType()
            While Not winType.FullName.StartsWith("System.")
                winType = winType.BaseType
            End While
            For Each handler As MethodInfo In GetType(VB6Events).GetMethods(BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                Dim ev As EventInfo = winType.GetEvent(handler.Name)
                If ev IsNot Nothing AndAlso handler.GetParameters().Length = 2 Then ev.AddEventHandler(obj, [Delegate].CreateDelegate(ev.EventHandlerType, handler))
            Next
        End Sub

        ''' <summary>Calls each handler of the VB6 event that this library declares for the sender under the name; gives back the arguments.</summary>
        Private Function Raise(sender As Object, name As String, ParamArray args As Object()) As Object()
            Dim type As Type = sender.GetType()
            Do While _initializing = 0 AndAlso type IsNot Nothing
                Dim field As FieldInfo = type.GetField(name & "Event", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                If field IsNot Nothing AndAlso type.Assembly Is GetType(VB6Events).Assembly Then
                    Dim handlers = TryCast(field.GetValue(sender), [Delegate])
                    If handlers IsNot Nothing Then
                        For Each handler As [Delegate] In handlers.GetInvocationList()
                            Try
                                handler.DynamicInvoke(args)
                            Catch ex As TargetInvocationException
                                ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                            End Try
                        Next
                    End If
                    Exit Do
                End If
                type = type.BaseType
            Loop
            Return args
        End Function

        ''' <summary>VB6's Shift argument: 1 Shift, 2 Ctrl, 4 Alt.</summary>
        Private Function ShiftState(keys As Keys) As Short
            Return CShort(If((keys And Keys.Shift) <> 0, 1, 0) Or If((keys And Keys.Control) <> 0, 2, 0) Or If((keys And Keys.Alt) <> 0, 4, 0))
        End Function

        ''' <summary>Scale units per pixel of the object, or of its nearest container that has a ScaleMode.</summary>
        Private Function UnitsPerPixel(sender As Object, isHorizontal As Boolean) As Single
            Dim ctl = TryCast(sender, Control), scaleMode As PropertyInfo = Nothing
            While ctl IsNot Nothing AndAlso scaleMode Is Nothing
                scaleMode = ctl.GetType().GetProperty("ScaleMode")
                If scaleMode Is Nothing Then ctl = ctl.Parent
            End While
            Return UnitToPixelRatio(If(scaleMode Is Nothing, ScaleModeConstants.vbTwips, CInt(scaleMode.GetValue(ctl))), isHorizontal)
        End Function

        Private Sub Mouse(sender As Object, name As String, e As MouseEventArgs)
            Dim button As Integer = If(e.Button.HasFlag(MouseButtons.Left), 1, 0) Or If(e.Button.HasFlag(MouseButtons.Right), 2, 0) Or If(e.Button.HasFlag(MouseButtons.Middle), 4, 0)
            Raise(sender, name, CShort(button), ShiftState(Control.ModifierKeys), e.X * UnitsPerPixel(sender, True), e.Y * UnitsPerPixel(sender, False))
        End Sub

        ' The handlers, by WinForms event. A check box, option button, list or tab strip is clicked when its value changes, as in VB6.
        Private Sub Load(sender As Object, e As EventArgs)
            Raise(sender, "Load")
        End Sub

        Private Sub Activated(sender As Object, e As EventArgs)
            Raise(sender, "Activate")
        End Sub

        Private Sub Deactivate(sender As Object, e As EventArgs)
            Raise(sender, "Deactivate")
        End Sub

        Private Sub Resize(sender As Object, e As EventArgs)
            Raise(sender, "Resize")
        End Sub

        Private Sub Paint(sender As Object, e As EventArgs)
            Raise(sender, "Paint")
        End Sub

        Private Sub Click(sender As Object, e As EventArgs)
            If Not (TypeOf sender Is CheckBox OrElse TypeOf sender Is RadioButton OrElse TypeOf sender Is ListControl OrElse TypeOf sender Is TabControl) Then Raise(sender, "Click")
        End Sub

        Private Sub CheckStateChanged(sender As Object, e As EventArgs)
            If TypeOf sender Is CheckBox Then Raise(sender, "Click")
        End Sub

        Private Sub CheckedChanged(sender As Object, e As EventArgs)
            If TypeOf sender Is RadioButton AndAlso DirectCast(sender, RadioButton).Checked Then Raise(sender, "Click")
        End Sub

        ''' <summary>A list or tab strip is clicked when its selection changes; an SSTab's Click gets the tab it left.</summary>
        Private Sub SelectedIndexChanged(sender As Object, e As EventArgs)
            If TypeOf sender Is VB6SSTab Then
                Raise(sender, "Click", DirectCast(sender, VB6SSTab).PreviousTab)
            ElseIf TypeOf sender Is ListControl OrElse TypeOf sender Is TabControl Then
                Raise(sender, "Click")
            End If
        End Sub

        Private Sub Deselected(sender As Object, e As TabControlEventArgs)
            If TypeOf sender Is VB6SSTab Then DirectCast(sender, VB6SSTab).PreviousTab = CShort(e.TabPageIndex)
        End Sub

        Private Sub DoubleClick(sender As Object, e As EventArgs)
            Raise(sender, "DblClick")
        End Sub

        Private Sub TextChanged(sender As Object, e As EventArgs)
            If sender.GetType().GetEvent("ValueChanged") Is Nothing Then Raise(sender, "Change")
        End Sub

        Private Sub ValueChanged(sender As Object, e As EventArgs)
            Raise(sender, "Change")
        End Sub

        Private Sub GotFocus(sender As Object, e As EventArgs)
            Raise(sender, "GotFocus")
        End Sub

        Private Sub LostFocus(sender As Object, e As EventArgs)
            Raise(sender, "LostFocus")
        End Sub

        Private Sub Scroll(sender As Object, e As EventArgs)
            Raise(sender, "Scroll")
        End Sub

        Private Sub DropDown(sender As Object, e As EventArgs)
            Raise(sender, "DropDown")
        End Sub

        Private Sub Tick(sender As Object, e As EventArgs)
            Raise(sender, "Timer")
        End Sub

        Private Sub KeyDown(sender As Object, e As KeyEventArgs)
            Raise(sender, "KeyDown", CShort(e.KeyCode), ShiftState(e.Modifiers))
        End Sub

        Private Sub KeyUp(sender As Object, e As KeyEventArgs)
            Raise(sender, "KeyUp", CShort(e.KeyCode), ShiftState(e.Modifiers))
        End Sub

        ''' <summary>A KeyAscii that the handler changes changes the key; 0 swallows it.</summary>
        Private Sub KeyPress(sender As Object, e As KeyPressEventArgs)
            Dim keyAscii = CShort(Raise(sender, "KeyPress", CShort(AscW(e.KeyChar)))(0))
            If keyAscii = 0 Then e.Handled = True Else e.KeyChar = ChrW(keyAscii)
        End Sub

        Private Sub MouseDown(sender As Object, e As MouseEventArgs)
            Mouse(sender, "MouseDown", e)
        End Sub

        Private Sub MouseUp(sender As Object, e As MouseEventArgs)
            Mouse(sender, "MouseUp", e)
        End Sub

        Private Sub MouseMove(sender As Object, e As MouseEventArgs)
            Mouse(sender, "MouseMove", e)
        End Sub

        ''' <summary>Cancel keeps the focus.</summary>
        Private Sub Validating(sender As Object, e As CancelEventArgs)
            e.Cancel = CBool(Raise(sender, "Validate", False)(0))
        End Sub

        ''' <summary>QueryUnload, then Unload; a Cancel of either keeps the form open.</summary>
        Private Sub FormClosing(sender As Object, e As FormClosingEventArgs)
            ' VB6's UnloadMode by CloseReason: None, WindowsShutDown, MdiFormClosing, UserClosing, TaskManagerClosing, FormOwnerClosing, ApplicationExitCall.
            Dim mode As Short = If(sender Is ClosingByCode, 1S, {1S, 2S, 4S, 0S, 3S, 5S, 1S}(e.CloseReason))
            e.Cancel = CShort(Raise(sender, "QueryUnload", 0S, mode)(0)) <> 0 OrElse CShort(Raise(sender, "Unload", 0S)(0)) <> 0
        End Sub
    End Module

End Namespace
