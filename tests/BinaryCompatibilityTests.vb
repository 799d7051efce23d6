''' <summary>The BinaryCompatibility pragma through the engine, with a compatible DLL carrying a type library.</summary>
Public Class BinaryCompatibilityTests
    ''' <summary>
    ''' The three GUIDs go into the type library inside Compat.dll and are expected back, uppercased
    ''' and in this order, in the ComClass attribute of Counter.vb.
    ''' </summary>
    <Fact>
    Public Sub ClassesKeepTheGuidsOfTheCompatibleLibrary()
        Dim ids = {Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid()}   ' CLSID, IID, events IID
        Dim sol = Sample.Open("Sample", True,
            Sub(folder)
                ' The type library is written after 100 zero bytes, so it does not start at the
                ' beginning of Compat.dll.
                File.WriteAllBytes(Path.Combine(folder, "Compat.dll"), New Byte(99) {}.Concat(MsftTypeLib.Build("Sample", Guid.NewGuid(), 1, 0, "Counter", ids)).ToArray())
                Dim vbp = Path.Combine(folder, "Sample.vbp"), cls = Path.Combine(folder, "Counter.cls")
                ' The project turns into an OleDll whose compatible file is Compat.dll; the two
                ' settings are appended after the existing .vbp text.
                File.WriteAllText(vbp, File.ReadAllText(vbp).Replace("Type=Exe", "Type=OleDll") & "CompatibleMode=""2""" & vbCrLf & "CompatibleEXE32=""Compat.dll""" & vbCrLf)
                File.WriteAllText(cls, File.ReadAllText(cls).Replace("VB_Exposed = False", "VB_Exposed = True" & vbCrLf & "'## BinaryCompatibility"))
            End Sub)
        Dim folderOut = Path.GetDirectoryName(sol.Projects.Single().OutputProjectFile)
        Assert.Contains(String.Format("<ComClass(""{0}"", ""{1}"", ""{2}"")>", ids.Select(Function(id) id.ToString().ToUpper()).ToArray()), File.ReadAllText(Path.Combine(folderOut, "Counter.vb")))
        Assert.Contains("<RegisterForComInterop>True</RegisterForComInterop>", File.ReadAllText(sol.Projects.Single().OutputProjectFile))
    End Sub
End Class
