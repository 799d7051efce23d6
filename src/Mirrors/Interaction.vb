' Mirrors VBA.Interaction: application and process control, registry settings, dialogs, and the
' selection functions Choose, IIf and Switch. The selection functions are declared with Object
' values here. _ScalarFunctions adds Single-typed forms, and _SpecialCases adds Object and
' per-type forms, several of them under the same targets. Dialog functions carry an ArgumentOrder
' that lists only their leading parameters.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA.Interaction")>
        Public Class Interaction
            ''' <summary>
            ''' This entry takes a String title; _SpecialCases._AppActivate_Object maps to the same
            ''' AppActivate6 target with an Object title.
            ''' </summary>
            <VB6TranslateAttribute("AppActivate6")>
            Public Shared Sub AppActivate(ByVal Title As String, Optional ByVal Wait As Boolean = False)
            End Sub
            <VB6TranslateAttribute("Beep")>
            Public Shared Sub Beep()
            End Sub
            ''' <summary>
            ''' CallType uses the VbCallType mirror enum, for example VbGet = 2, and any call
            ''' arguments follow in the ParamArray.
            ''' </summary>
            <VB6TranslateAttribute("CallByName")>
            Public Shared Function CallByName(ByVal obj As Object, ByVal ProcName As String, ByVal CallType As VbCallType, ByVal ParamArray Args() As Object) As Object
                Return Nothing
            End Function
            ''' <summary>
            ''' Index is Single here. Choose is also the target of _SpecialCases._Choose_Object
            ''' (Object index) and _ScalarFunctions.Scalar_Choose (Integer index, Single values).
            ''' </summary>
            <VB6TranslateAttribute("Choose")>
            Public Shared Function Choose(ByVal Index As Single, ByVal ParamArray Choice() As Object) As Object
                Return Nothing
            End Function
            <VB6TranslateAttribute("Command")>
            Public Shared Function Command() As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("CreateObject6")>
            Public Shared Function CreateObject(ByVal ClassName As String, Optional ByVal ServerName As String = Nothing) As Object
                Return Nothing
            End Function
            ''' <summary>
            ''' Section and Key are optional, so a call may name only the application.
            ''' </summary>
            <VB6TranslateAttribute("DeleteSetting")>
            Public Shared Sub DeleteSetting(ByVal AppName As String, Optional ByVal Section As String = Nothing, Optional ByVal Key As String = Nothing)
            End Sub
            ''' <summary>
            ''' DoEvents maps to DoEvents6 and returns Int32.
            ''' </summary>
            <VB6TranslateAttribute("DoEvents6")>
            Public Shared Function DoEvents() As Int32
                Return 0
            End Function
            <VB6TranslateAttribute("Environ", SupportsNull:=True)>
            Public Shared Function [Environ](ByVal Expression As String) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("GetAllSettings")>
            Public Shared Function GetAllSettings(ByVal AppName As String, ByVal Section As String) As String()
                Return Nothing
            End Function
            <VB6TranslateAttribute("GetObject")>
            Public Shared Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal Classname As String = Nothing) As Object
                Return Nothing
            End Function
            <VB6TranslateAttribute("GetSetting")>
            Public Shared Function GetSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, Optional ByVal DefaultValue As String = Nothing) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' IIf translates to If, as does _ScalarFunctions.Scalar_IIf, while the typed IIf
            ''' overloads in _SpecialCases translate to IIf.
            ''' </summary>
            <VB6TranslateAttribute("If")>
            Public Shared Function IIf(ByVal Expression As Boolean, ByVal TruePart As Object, ByVal FalsePart As Object) As Object
                Return Nothing
            End Function
            ''' <summary>
            ''' ArgumentOrder lists positions 0 to 4 of the seven parameters, so HelpFile and
            ''' Context at positions 5 and 6 are absent from it.
            ''' </summary>
            <VB6TranslateAttribute("InputBox6", ArgumentOrder:="0,1,2,3,4")>
            Public Shared Function InputBox(ByVal Prompt As String, Optional ByVal Title As String = Nothing, Optional ByVal DefaultValue As String = Nothing, Optional ByVal XPos As Integer = 0, Optional ByVal YPos As Integer = 0, Optional ByVal HelpFile As String = Nothing, Optional ByVal Context As Integer = 0) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' ArgumentOrder "0,1,2" keeps Prompt, Buttons and Title in place and leaves HelpFile
            ''' and HelpContext out. Buttons defaults to vbApplicationModal (0), and the result is
            ''' the VbMsgBoxResult mirror enum.
            ''' </summary>
            <VB6TranslateAttribute("MsgBox6", ArgumentOrder:="0,1,2")>
            Public Shared Function MsgBox(ByVal Prompt As String, Optional ByVal Buttons As VbMsgBoxStyle = VbMsgBoxStyle.vbApplicationModal, Optional ByVal Title As String = Nothing, Optional ByVal HelpFile As String = Nothing, Optional ByVal HelpContext As Integer = 0) As VbMsgBoxResult
                Return Nothing
            End Function
            ''' <summary>
            ''' Partition takes all four values as Integer and returns the range as a String.
            ''' </summary>
            <VB6TranslateAttribute("Partition")>
            Public Shared Function Partition(ByVal Number As Integer, ByVal Start As Integer, ByVal StopVal As Integer, ByVal Interval As Integer) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("SaveSetting")>
            Public Shared Sub SaveSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, ByVal Setting As String)
            End Sub
            ''' <summary>
            ''' The target is a member path, My.Computer.Keyboard.SendKeys, rather than a function
            ''' name, and Wait defaults to False.
            ''' </summary>
            <VB6TranslateAttribute("My.Computer.Keyboard.SendKeys")>
            Public Shared Sub SendKeys(ByVal keys As String, Optional ByVal Wait As Boolean = False)
            End Sub
            ''' <summary>
            ''' Switch takes twenty fixed Boolean-test and Object-value pairs, then a ParamArray for
            ''' any further pairs; _ScalarFunctions.Scalar_Switch repeats this shape but returns
            ''' Single.
            ''' </summary>
            <VB6TranslateAttribute("VB.Switch")>
            Public Shared Function Switch(ByVal test1 As Boolean, ByVal value1 As Object, ByVal test2 As Boolean, ByVal value2 As Object, ByVal test3 As Boolean, ByVal value3 As Object, ByVal test4 As Boolean, ByVal value4 As Object, ByVal test5 As Boolean, ByVal value5 As Object, ByVal test6 As Boolean, ByVal value6 As Object, ByVal test7 As Boolean, ByVal value7 As Object, ByVal test8 As Boolean, ByVal value8 As Object, ByVal test9 As Boolean, ByVal value9 As Object, ByVal test10 As Boolean, ByVal value10 As Object, ByVal test11 As Boolean, ByVal value11 As Object, ByVal test12 As Boolean, ByVal value12 As Object, ByVal test13 As Boolean, ByVal value13 As Object, ByVal test14 As Boolean, ByVal value14 As Object, ByVal test15 As Boolean, ByVal value15 As Object, ByVal test16 As Boolean, ByVal value16 As Object, ByVal test17 As Boolean, ByVal value17 As Object, ByVal test18 As Boolean, ByVal value18 As Object, ByVal test19 As Boolean, ByVal value19 As Object, ByVal test20 As Boolean, ByVal value20 As Object, ByVal ParamArray args() As Object) As Object
                Return Nothing
            End Function
            ''' <summary>
            ''' Shell returns Double, and WindowStyle defaults to vbMinimizedFocus.
            ''' </summary>
            <VB6TranslateAttribute("Shell")>
            Public Shared Function Shell(ByVal PathName As String, Optional ByVal WindowStyle As VbAppWinStyle = VbAppWinStyle.vbMinimizedFocus) As Double
                Return 0
            End Function

        End Class
    End Class
End Namespace
