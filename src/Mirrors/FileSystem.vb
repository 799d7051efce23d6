' Mirrors VBA.FileSystem: directory and attribute operations that keep their names, and
' file-number operations mapped to 6-suffixed targets. Get and Put carry an ArgumentOrder because
' VB6 writes the record number before the variable, while the target takes them the other way
' round. Seek and CurDir share their targets with Sub and Object forms in _SpecialCases, so a
' target renamed here must be renamed there too.
Imports VBLibrary

Namespace Mirrors
    Partial Friend Class Mirror_VBA
        <CompilerServices.StandardModule>
        <VB6ObjectAttribute("VBA.FileSystem")>
        Public Class FileSystem
            <VB6TranslateAttribute("ChDir")>
            Public Shared Sub ChDir(ByVal Path As String)
            End Sub
            <VB6TranslateAttribute("ChDrive")>
            Public Shared Sub ChDrive(ByVal Drive As String)
            End Sub
            ''' <summary>
            ''' CurDir6 is also the target of _SpecialCases._CurDir_Object, which takes and returns
            ''' Object instead of String.
            ''' </summary>
            <VB6TranslateAttribute("CurDir6", SupportsNull:=True, SuppressTypeConversion:="0")>
            Public Shared Function CurDir(Optional ByVal Drive As String = Nothing) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("Dir6")>
            Public Shared Function Dir(Optional ByVal PathName As String = Nothing, Optional ByVal Attributes As VbFileAttribute = VbFileAttribute.vbNormal) As String
                Return Nothing
            End Function
            <VB6TranslateAttribute("EOF6")>
            Public Shared Function EOF(ByVal FileNumber As Int32) As Boolean
                Return False
            End Function
            ''' <summary>
            ''' ArgumentOrder lists only position 0 of the two parameters; ReturnType defaults to 1.
            ''' </summary>
            <VB6TranslateAttribute("FileAttr6", ArgumentOrder:="0")>
            Public Shared Function FileAttr(ByVal FileNumber As Int32, Optional ByVal ReturnType As Int16 = 1) As Int32
                Return 0
            End Function
            <VB6TranslateAttribute("FileCopy")>
            Public Shared Sub [FileCopy](ByVal Source As String, ByVal Destination As String)
            End Sub
            <VB6TranslateAttribute("FileDateTime6")>
            Public Shared Function FileDateTime(ByVal PathName As String) As Date
                Return #12/30/1899#
            End Function
            <VB6TranslateAttribute("FileLen")>
            Public Shared Function FileLen(ByVal PathName As String) As Int32
                Return 0
            End Function
            ''' <summary>
            ''' RangeNumber defaults to -1, and the result is Int16, the VB6 Integer width.
            ''' </summary>
            <VB6TranslateAttribute("FreeFile6")>
            Public Shared Function FreeFile(Optional ByVal RangeNumber As Int32 = -1) As Int16
                Return 0
            End Function
            ''' <summary>
            ''' ArgumentOrder "0,2,1" lists source positions in target order. VB6 Get #1, 5, buf
            ''' therefore becomes (1, buf, 5), matching FileGet's file, value, record order.
            ''' SuppressDefaultMemberConversion names position 2, the variable, which is ByRef
            ''' because the call writes into it.
            ''' </summary>
            <VB6TranslateAttribute("FileGet6", ArgumentOrder:="0,2,1", SuppressDefaultMemberConversion:="2")>
            Public Shared Sub [Get](ByVal [FileNumber] As Int32, Optional ByVal [recNumber] As Int32 = 1, Optional ByRef [variable] As Single = 0)
            End Sub
            <VB6TranslateAttribute("GetAttr")>
            Public Shared Function GetAttr(ByVal PathName As String) As VbFileAttribute
                Return VbFileAttribute.vbNormal
            End Function
            <VB6TranslateAttribute("Kill")>
            Public Shared Sub Kill(ByVal PathName As String)
            End Sub
            <VB6TranslateAttribute("Loc6")>
            Public Shared Function Loc(ByVal FileNumber As Int32) As Int32
                Return 0
            End Function
            <VB6TranslateAttribute("LOF6")>
            Public Shared Function LOF(ByVal FileNumber As Int32) As Int32
                Return 0
            End Function
            <VB6TranslateAttribute("MkDir")>
            Public Shared Sub MkDir(ByVal Path As String)
            End Sub
            ''' <summary>
            ''' Put uses the same reordering as Get, so Put #1, 5, buf becomes (1, buf, 5) for
            ''' FilePut6.
            ''' </summary>
            <VB6TranslateAttribute("FilePut6", ArgumentOrder:="0,2,1", SuppressDefaultMemberConversion:="2")>
            Public Shared Sub [Put](ByVal [FileNumber] As Int32, Optional ByVal [recNumber] As Int32 = 1, Optional ByRef [variable] As Single = 0)
            End Sub
            <VB6TranslateAttribute("FileReset6")>
            Public Shared Sub Reset()
            End Sub
            <VB6TranslateAttribute("RmDir")>
            Public Shared Sub RmDir(ByVal Path As String)
            End Sub
            ''' <summary>
            ''' This function form reads the position; _SpecialCases._Seek_Sub, with the same
            ''' FileSeek6 target, takes a position to set.
            ''' </summary>
            <VB6TranslateAttribute("FileSeek6")>
            Public Shared Function Seek(ByVal FileNumber As Int32) As Int32
                Return 0
            End Function
            <VB6TranslateAttribute("SetAttr")>
            Public Shared Sub SetAttr(ByVal PathName As String, ByVal Attributes As VbFileAttribute)
            End Sub

            ''' <summary>
            ''' Width maps to FileWidth6 and takes both values as Int32.
            ''' </summary>
            <VB6TranslateAttribute("FileWidth6")>
            Public Shared Sub Width(ByVal fileNumber As Int32, ByVal fileWidth As Int32)
            End Sub

        End Class
    End Class
End Namespace
