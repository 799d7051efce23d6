' Stand-in for cvtres.exe, the resource converter that link.exe runs on its .res inputs:
'     cvtres /machine:IX86 /out:"<file>.obj" "<file>.res" ...
' It checks that each input is a Win32 .res file (one that starts with the empty 32-byte entry)
' and writes the object that the link.exe stand-in reads: the entries of all inputs, in .res form.
Module Cvtres

    Private ReadOnly ResStart As Byte() = {0, 0, 0, 0, &H20, 0, 0, 0, &HFF, &HFF, 0, 0, &HFF, &HFF, 0, 0}

    Function Main(args As String()) As Integer
        ' An absolute Linux path also starts with "/"; an option has no other "/" before its ":".
        Dim inputs = args.Where(Function(a) Not a.StartsWith("/") OrElse a.Split(":"c)(0).LastIndexOf("/"c) > 0).ToList()
        Dim outFile = args.Except(inputs).FirstOrDefault(Function(a) a.StartsWith("/out:", StringComparison.OrdinalIgnoreCase))
        If outFile Is Nothing OrElse inputs.Count = 0 Then
            Console.WriteLine("CVTRES : fatal error: an /out: file and at least one .res file are required")
            Return 1
        End If

        Dim data = inputs.Select(Function(f) If(File.Exists(f), File.ReadAllBytes(f), New Byte() {})).ToList()
        For i = 0 To inputs.Count - 1
            If data(i).Length < 32 OrElse Not data(i).Take(16).SequenceEqual(ResStart) Then
                Console.WriteLine("CVTRES : fatal error: '{0}' cannot be opened or is not a .res file", inputs(i))
                Return 1
            End If
        Next
        File.WriteAllBytes(outFile.Substring(5), data.SelectMany(Function(d) d).ToArray())
        Return 0
    End Function

End Module
