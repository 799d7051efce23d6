''' <summary>Copies a VB6 project from tests/Data to a fresh folder and runs the engine on it.</summary>
Friend Module Sample
    Private ReadOnly DataFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "tests", "Data")

    Function CopyProject(name As String) As String
        Dim target = Path.Combine(Path.GetTempPath(), "vbm-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(target)
        For Each file In Directory.GetFiles(Path.Combine(DataFolder, name))
            IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)))
        Next
        Return target
    End Function

    ''' <summary>Parses the copied project; when convert is set, also Process, Convert and Write.</summary>
    Function Open(name As String, Optional convert As Boolean = False, Optional prepare As Action(Of String) = Nothing) As VBSolution
        TranslateHelpers.ApplyApplicationSettings()
        Dim folder = CopyProject(name)
        If prepare IsNot Nothing Then prepare(folder)
        Dim sol As New VBSolution(Directory.GetFiles(folder, "*.vb?").First())
        sol.Parse()
        If convert Then
            sol.OutputPath = Path.Combine(folder, "out")
            sol.Process()
            sol.Convert()
            sol.Write()
        End If
        Return sol
    End Function
End Module
