' Stand-in for the .NET Framework SDK's ResGen.exe, as VBProject.GenerateResourcesDesigner runs it:
'     ResGen /str:vb,My.Resources,Resources "_temp.resx" "My.Resources.Resources.resources"
' It reads the .resx and writes the binary .resources (by default beside the input) and, with
' /str:language[,namespace[,class[,file]]], the strongly typed class (by default named after the
' .resources file), through the framework's ResXResourceReader, ResourceWriter and
' StronglyTypedResourceBuilder. The class file gets CRLF line ends and "Global." type names, as
' the Windows ResGen writes them.
Module ResGen

    Function Main(args As String()) As Integer
        Dim str As String() = Nothing
        Dim files As New List(Of String)
        For Each arg In args
            If arg.StartsWith("/str:", StringComparison.OrdinalIgnoreCase) Then
                str = arg.Substring(5).Split(","c)
            Else
                files.Add(arg)
            End If
        Next
        If files.Count = 0 Then
            Console.WriteLine("Usage: ResGen [/str:language[,namespace[,class[,file]]]] input.resx [output.resources]")
            Return 1
        End If

        Dim input As String = files(0)
        Dim output As String = If(files.Count > 1, files(1), Path.ChangeExtension(input, ".resources"))
        Try
            Using reader As New ResXResourceReader(input), writer As New ResourceWriter(output)
                For Each entry As DictionaryEntry In reader
                    writer.AddResource(CStr(entry.Key), entry.Value)
                Next
            End Using
            If str IsNot Nothing Then
                Dim provider = CodeDomProvider.CreateProvider(str(0))
                Dim className = If(str.Length > 2, str(2), Path.GetFileNameWithoutExtension(output))
                Dim codeFile = If(str.Length > 3, str(3), Path.ChangeExtension(output, provider.FileExtension))
                Dim unmatchable As String() = Nothing
                Dim unit = StronglyTypedResourceBuilder.Create(input, className, If(str.Length > 1, str(1), Nothing), provider, True, unmatchable)
                Dim code As New StringWriter() With {.NewLine = ControlChars.CrLf}
                provider.GenerateCodeFromCompileUnit(unit, code, New CodeGeneratorOptions())
                ' Mono's builder marks no type global, so "Global." goes before every framework type;
                ' on Windows it stands before the ResourceManager and attribute types, as the caller reads.
                File.WriteAllText(codeFile, Regex.Replace(code.ToString(), "(?<=[\s(<,])System\.", "Global.System."))
                For Each name In unmatchable
                    Console.WriteLine("ResGen : warning: resource '{0}' has no valid property name and was skipped", name)
                Next
            End If
        Catch ex As Exception
            Console.WriteLine("ResGen : error: " & ex.Message)
            Return 1
        End Try
        Return 0
    End Function

End Module
