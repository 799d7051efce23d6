''' <summary>VB6 paths (backslashes, "..") joined and made relative on this platform.</summary>
Public Class PathTests
    ''' <summary>
    ''' Root is used only to build expected paths; nothing is created under it.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "vbm-paths")

    <Fact>
    Public Sub CombinePathTurnsVB6PathsIntoFullPlatformPaths()
        Dim prj = Path.Combine(Root, "prj")
        Assert.Equal(Path.Combine(prj, "Forms", "frmMain.frm"), ParseHelpers.CombinePath(prj, "Forms\frmMain.frm"))
        Assert.Equal(Path.Combine(Root, "Shared", "x.bas"), ParseHelpers.CombinePath(prj, "..\Shared\x.bas"))
        ' Forward slashes and backslashes may be mixed in one relative path.
        Assert.Equal(Path.Combine(Root, "a", "b.cls"), ParseHelpers.CombinePath(prj, "../a\b.cls"))
        ' The expected value keeps the backslash of a name that contains a wildcard.
        Assert.Equal(Path.Combine(prj, "data\*.txt"), ParseHelpers.CombinePath(prj, "data\*.txt"))
    End Sub

    <Fact>
    Public Sub GetRelativePathClimbsWithBackslashes()
        Dim file = Path.Combine(Root, "out", "References", "VBLibrary.dll")
        ' The result uses backslashes on any platform. A base ending with the separator gives no
        ' leading "..".
        Assert.Equal("References\VBLibrary.dll", TranslateHelpers.GetRelativePath(file, Path.Combine(Root, "out") & Path.DirectorySeparatorChar))
        ' A base without a trailing separator is taken as a folder, and the result climbs out of
        ' App with "..".
        Assert.Equal("..\References\VBLibrary.dll", TranslateHelpers.GetRelativePath(file, Path.Combine(Root, "out", "App")))
    End Sub
End Class

''' <summary>The catalogues the engine reads from its embedded resources.</summary>
Public Class CatalogueTests
    <Fact>
    Public Sub DeclareMappingsAreFoundWithoutTheAnsiSuffix()
        Dim methods As String = Nothing, byrefStrings As String = Nothing
        ' GetTempPathA is found under its name without the A suffix. The alias is empty, and the
        ' ByRef outputs give the .NET method and the ByRef string parameter.
        Assert.Equal("", TranslateHelpers.GetDeclareAlias("kernel32", "GetTempPathA", methods, byrefStrings))
        Assert.Equal("System.IO.Path.GetTempPath", methods)
        Assert.Equal("lpBuffer", byrefStrings)
        ' An unknown API gives Nothing.
        Assert.Null(TranslateHelpers.GetDeclareAlias("kernel32", "NoSuchApi"))
    End Sub
End Class
