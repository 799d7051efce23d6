' Keeps one shared index of type library entries, stored as index.xml in the interop cache folder.
' The shared constructor calls SetTlbCachePath with an empty path, which fixes the folder and file
' and loads the instance. The shared methods then read or change that instance, and AddTypeLibInfo
' and RemoveTypeLibInfo rewrite the whole file through Save. Read and write errors are swallowed,
' so a missing or unreadable file gives an empty index.
Option Strict On

Imports System.IO
Imports System.Linq
Imports System.Xml.Serialization

Public Class TypeLibIndex

    ''' <summary>
    ''' XmlSerializer fills and writes this list through the get-only TypeLibInfos property.
    ''' </summary>
    Private ReadOnly _TypeLibInfos As New List(Of TypeLibInfo)
    Private Shared s_cachePath As String, s_fileName As String
    Private Shared s_instance As TypeLibIndex

    Shared Sub New()
        SetTlbCachePath(String.Empty)
    End Sub

    Public Shared Sub AddTypeLibInfo(ByVal info As TypeLibInfo)
        ' Entries with an empty Guid are dropped without notice.
        If info.Guid.Length = 0 Then Exit Sub
        s_instance.TypeLibInfos.Add(info)
        Save()
    End Sub

    Private Shared Function LoadIndex(ByVal fileName As String) As TypeLibIndex
        Try
            If System.IO.File.Exists(fileName) Then

                Using stream As New FileStream(fileName, FileMode.Open)
                    Dim xs As New XmlSerializer(GetType(TypeLibIndex), String.Empty)
                    Return (CType(xs.Deserialize(stream), TypeLibIndex))
                End Using

            End If
        Catch
        End Try
        Return New TypeLibIndex
    End Function

    Public Shared Sub RemoveTypeLibInfo(ByVal info As TypeLibInfo)
        s_instance.TypeLibInfos.Remove(info)
        Save()
    End Sub

    Public Shared Function ResetCache() As Boolean
        Dim failed As Boolean
        ' Both deletions run even if the first fails, and the list is cleared either way. The
        ' result is False if either deletion failed.
        If Not DirectoryDelete(s_cachePath, True, 1) Then failed = True
        If Not FileDelete(s_fileName) Then failed = True
        s_instance.TypeLibInfos.Clear()
        Return Not failed
    End Function

    Public Shared Sub Save()
        If s_instance Is Nothing Then Exit Sub

        Try

            ' Make sure that the interop cache folder exists. 
            If Not Directory.Exists(s_cachePath) Then
                Directory.CreateDirectory(s_cachePath)
            End If

            ' FileMode.Create truncates any previous index file.
            Using stream As New FileStream(s_fileName, FileMode.Create)
                Dim xs As New XmlSerializer(GetType(TypeLibIndex), String.Empty)
                xs.Serialize(stream, s_instance)
            End Using

        Catch
        End Try
    End Sub

    Public Shared Function SearchByGuid(ByVal guid As String, ByVal version As String) As TypeLibInfo
        If guid.Length = 0 Then Return Nothing

        ' Appending ".0" guarantees a minor part, so "2" becomes "2.0". Parts are read as hex, so
        ' "1.a" gives major 1 and minor 10.
        Dim verParts As String() = (version & ".0").Split("."c)
        Dim major As Integer = CInt("&H" & verParts(0))
        Dim minor As Integer = CInt("&H" & verParts(1))

        For Each info As TypeLibInfo In s_instance.TypeLibInfos.Where(Function(x) EqualStrings(x.Guid, guid))
            Dim otherParts As String() = (info.Version & ".0").Split("."c)
            Dim otherMajor As Integer = CInt("&H" & otherParts(0))
            Dim otherMinor As Integer = CInt("&H" & otherParts(1))
            ' An entry matches on an identical version string, or on the same major with an equal
            ' or higher minor. A request for 2.0 accepts 2.1 but not 3.0, and the first match in
            ' list order wins.
            If EqualStrings(info.Version, version) OrElse _
                (otherMajor = major AndAlso otherMinor >= minor) Then
                Return info
            End If
        Next

        Return Nothing
    End Function

    Public Shared Function SearchByName(ByVal name As String) As TypeLibInfo
        For Each info As TypeLibInfo In s_instance.TypeLibInfos
            ' The name is checked against the entry's name, namespace and alternate name.
            If IsAnyOf(name, info.Name, info.TypeLibraryNamespace, info.AlternateName) Then Return info
        Next

        Return Nothing
    End Function

    Public Shared Sub SetTlbCachePath(ByVal tlbCachePath As String)
        If String.IsNullOrEmpty(tlbCachePath) Then
            tlbCachePath = Path.Combine(TranslateHelpers.GetVBMTAppDataPath(), "Interop")
        End If

        If Not Path.IsPathRooted(tlbCachePath) Then
            ' A relative cache path is resolved against the application's folder.
            tlbCachePath = Path.Combine(My.Application.Info.DirectoryPath, tlbCachePath)
        End If

        s_cachePath = tlbCachePath
        s_fileName = ParseHelpers.CombinePath(s_cachePath, "index.xml")
        s_instance = LoadIndex(s_fileName)
    End Sub

    Public Shared ReadOnly Property CachePath() As String
        Get
            Return s_cachePath
        End Get
    End Property

    Public ReadOnly Property TypeLibInfos() As List(Of TypeLibInfo)
        Get
            Return _TypeLibInfos
        End Get
    End Property

End Class
