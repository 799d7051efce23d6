' Stand-in for the Microsoft linker, link.exe, as ResToResX.CreateDLLFile runs it:
'     link /dll /noentry /machine:IX86 /out:"<file>.dll" "<file>.res"
' Like the real linker it has cvtres.exe (found beside it) turn the .res inputs into an object,
' and it writes the image from that object. The image is the resource data in .res form, which
' the kernel32 stand-in (stubs/win32/kernel32.c) opens with LoadLibraryA and enumerates.
Module Link

    Function Main(args As String()) As Integer
        Dim outFile As String = Nothing, machine As String = "IX86"
        Dim inputs As New List(Of String)
        For Each arg In args
            ' An absolute Linux path also starts with "/"; an option has no other "/" before its ":".
            If Not arg.StartsWith("/") OrElse arg.Split(":"c)(0).LastIndexOf("/"c) > 0 Then
                inputs.Add(arg)
            ElseIf arg.StartsWith("/out:", StringComparison.OrdinalIgnoreCase) Then
                outFile = arg.Substring(5)
            ElseIf arg.StartsWith("/machine:", StringComparison.OrdinalIgnoreCase) Then
                machine = arg.Substring(9)
            End If
        Next
        If outFile Is Nothing OrElse inputs.Count = 0 Then
            Console.WriteLine("LINK : fatal error: an /out: file and at least one input file are required")
            Return 1
        End If

        Dim obj As String = Path.GetTempFileName()
        Try
            Dim cvtresArgs = String.Format("/machine:{0} /out:""{1}"" ""{2}""", machine, obj, String.Join(""" """, inputs))
            Dim cvtres = Process.Start(New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cvtres.exe"), cvtresArgs) With {.UseShellExecute = False})
            cvtres.WaitForExit()
            If cvtres.ExitCode <> 0 Then
                Console.WriteLine("LINK : fatal error: cvtres.exe failed with exit code {0}", cvtres.ExitCode)
                Return cvtres.ExitCode
            End If
            File.Copy(obj, outFile, True)
            Return 0
        Finally
            File.Delete(obj)
        End Try
    End Function

End Module
