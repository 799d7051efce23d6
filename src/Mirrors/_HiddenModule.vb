' Mirrors VBA._HiddenModule: byte-count file input, the pointer functions, SPC and TAB, and four
' file output statements. The pointer functions and InputB map to 6-suffixed targets and each
' carries a VB6WarningID naming the limitation. The four output statements share one parameter
' shape: a file number followed by up to twenty String items. That shape must stay identical
' across all four, because they differ only in target. Those four are also the only members here
' with VB6AnnotationAttribute GraphicMethod set to True.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA._HiddenModule")>
        Public Class _HiddenModule
            ''' <summary>
            ''' The warning ID argument is VB6WarningID.InputBMayNotWork (4132), which is attached to
            ''' every translation of InputB to InputB6.
            ''' </summary>
            <VB6TranslateAttribute("InputB6", VB6WarningID.InputBMayNotWork)>
            Public Function InputB(ByVal Number As Integer, ByVal FileNumber As Integer) As String
                Return Nothing
            End Function
            ''' <summary>
            ''' ObjPtr, StrPtr and VarPtr each pair a 6-suffixed target with a NotSupported warning
            ''' ID and return Integer, a 32-bit value. ObjPtr and VarPtr take Object, while StrPtr
            ''' takes String.
            ''' </summary>
            <VB6TranslateAttribute("ObjPtr6", VB6WarningID.ObjPtrNotSupported)>
            Public Function ObjPtr(ByVal var As Object) As Integer
                Return 0
            End Function
            ''' <summary>
            ''' The file number comes first, then par1, which is required, then par2 to par20, which
            ''' are optional and default to Nothing. A statement printing more than twenty items has
            ''' no matching slot here.
            ''' </summary>
            <VB6AnnotationAttribute(GraphicMethod:=True)>
            <VB6TranslateAttribute("FilePrint6")>
            Public Sub Print_Dash(ByVal Number As Integer, ByVal par1 As String, Optional ByVal par2 As String = Nothing, Optional ByVal par3 As String = Nothing, Optional ByVal par4 As String = Nothing, Optional ByVal par5 As String = Nothing, Optional ByVal par6 As String = Nothing, Optional ByVal par7 As String = Nothing, Optional ByVal par8 As String = Nothing, Optional ByVal par9 As String = Nothing, Optional ByVal par10 As String = Nothing, Optional ByVal par11 As String = Nothing, Optional ByVal par12 As String = Nothing, Optional ByVal par13 As String = Nothing, Optional ByVal par14 As String = Nothing, Optional ByVal par15 As String = Nothing, Optional ByVal par16 As String = Nothing, Optional ByVal par17 As String = Nothing, Optional ByVal par18 As String = Nothing, Optional ByVal par19 As String = Nothing, Optional ByVal par20 As String = Nothing)
            End Sub
            ''' <summary>
            ''' The parameter list is identical to Print_Dash; only the target differs,
            ''' FilePrintLine6 instead of FilePrint6.
            ''' </summary>
            <VB6AnnotationAttribute(GraphicMethod:=True)>
            <VB6TranslateAttribute("FilePrintLine6")>
            Public Sub Print_DashLine(ByVal Number As Integer, ByVal par1 As String, Optional ByVal par2 As String = Nothing, Optional ByVal par3 As String = Nothing, Optional ByVal par4 As String = Nothing, Optional ByVal par5 As String = Nothing, Optional ByVal par6 As String = Nothing, Optional ByVal par7 As String = Nothing, Optional ByVal par8 As String = Nothing, Optional ByVal par9 As String = Nothing, Optional ByVal par10 As String = Nothing, Optional ByVal par11 As String = Nothing, Optional ByVal par12 As String = Nothing, Optional ByVal par13 As String = Nothing, Optional ByVal par14 As String = Nothing, Optional ByVal par15 As String = Nothing, Optional ByVal par16 As String = Nothing, Optional ByVal par17 As String = Nothing, Optional ByVal par18 As String = Nothing, Optional ByVal par19 As String = Nothing, Optional ByVal par20 As String = Nothing)
            End Sub
            ''' <summary>
            ''' SPC and TAB keep their names. SPC requires a count, while TAB's count is optional
            ''' and defaults to 0, so TAB may appear without an argument.
            ''' </summary>
            <VB6TranslateAttribute("SPC")>
            Public Function SPC(ByVal num As Integer) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("StrPtr6", VB6WarningID.StrPtrNotSupported)>
            Public Function StrPtr(ByVal var As String) As Integer
                Return 0
            End Function
            <VB6TranslateAttribute("TAB")>
            Public Function TAB(Optional ByVal num As Integer = 0) As String
                Return Nothing
            End Function

            ''' <summary>
            ''' VarPtr takes Object rather than String, which separates it from StrPtr above.
            ''' </summary>
            <VB6TranslateAttribute("VarPtr6", VB6WarningID.VarPtrNotSupported)>
            Public Function VarPtr(ByVal var As Object) As Integer
                Return 0
            End Function

            ''' <summary>
            ''' Write_Dash and Write_DashLine repeat the print parameter list and map to FileWrite6
            ''' and FileWriteLine6.
            ''' </summary>
            <VB6AnnotationAttribute(GraphicMethod:=True)>
            <VB6TranslateAttribute("FileWrite6")>
            Public Sub Write_Dash(ByVal Number As Integer, ByVal par1 As String, Optional ByVal par2 As String = Nothing, Optional ByVal par3 As String = Nothing, Optional ByVal par4 As String = Nothing, Optional ByVal par5 As String = Nothing, Optional ByVal par6 As String = Nothing, Optional ByVal par7 As String = Nothing, Optional ByVal par8 As String = Nothing, Optional ByVal par9 As String = Nothing, Optional ByVal par10 As String = Nothing, Optional ByVal par11 As String = Nothing, Optional ByVal par12 As String = Nothing, Optional ByVal par13 As String = Nothing, Optional ByVal par14 As String = Nothing, Optional ByVal par15 As String = Nothing, Optional ByVal par16 As String = Nothing, Optional ByVal par17 As String = Nothing, Optional ByVal par18 As String = Nothing, Optional ByVal par19 As String = Nothing, Optional ByVal par20 As String = Nothing)
            End Sub
            ''' <summary>
            ''' Only the target distinguishes this entry from Write_Dash, so any parameter change
            ''' must be made in both.
            ''' </summary>
            <VB6AnnotationAttribute(GraphicMethod:=True)>
            <VB6TranslateAttribute("FileWriteLine6")>
            Public Sub Write_DashLine(ByVal Number As Integer, ByVal par1 As String, Optional ByVal par2 As String = Nothing, Optional ByVal par3 As String = Nothing, Optional ByVal par4 As String = Nothing, Optional ByVal par5 As String = Nothing, Optional ByVal par6 As String = Nothing, Optional ByVal par7 As String = Nothing, Optional ByVal par8 As String = Nothing, Optional ByVal par9 As String = Nothing, Optional ByVal par10 As String = Nothing, Optional ByVal par11 As String = Nothing, Optional ByVal par12 As String = Nothing, Optional ByVal par13 As String = Nothing, Optional ByVal par14 As String = Nothing, Optional ByVal par15 As String = Nothing, Optional ByVal par16 As String = Nothing, Optional ByVal par17 As String = Nothing, Optional ByVal par18 As String = Nothing, Optional ByVal par19 As String = Nothing, Optional ByVal par20 As String = Nothing)
            End Sub
        End Class
    End Class
End Namespace
