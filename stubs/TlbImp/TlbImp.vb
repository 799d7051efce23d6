' Stands in for TlbImp.exe, the Windows SDK's type library importer, which does not exist on Linux.
' The engine runs it as VBProjectReference.CreateInteropAssembly runs TlbImp: the current directory
' is the interop cache folder, the first argument is the type library file (a trailing "\<n>"
' picks the n-th library in the file), then "/keyfile:..." or the options of an importtypelib
' pragma. It reads the library's name, GUID and version from the MSFT type library in the file
' and writes <Name>.dll (or the /out: file), an assembly with the ImportedFromTypeLib, Guid and
' TypeLibVersion attributes that declares no types, then prints "Type library imported to <file>".
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Runtime.InteropServices

Module Program
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: TlbImp <typelib file>[\<n>] [/out:<file>]")
            Return 1
        End If
        Dim fileName = args(0), index = 1
        Dim number = Text.RegularExpressions.Regex.Match(fileName, "\\(\d)$")
        If number.Success Then
            index = CInt(number.Groups(1).Value)
            fileName = fileName.Substring(0, number.Index)
        End If

        Dim tlb As TypeLibHeader = Nothing
        Try
            tlb = TypeLibHeader.Read(File.ReadAllBytes(fileName), index)
        Catch ex As Exception
            Console.Error.WriteLine("TlbImp error: " & ex.Message)
            Return 1
        End Try
        If tlb Is Nothing Then
            Console.Error.WriteLine("TlbImp error: {0} holds no type library #{1}", fileName, index)
            Return 1
        End If

        Dim outFile = tlb.Name & ".dll"
        For Each arg In args.Skip(1).Where(Function(a) a.StartsWith("/out:", StringComparison.OrdinalIgnoreCase))
            outFile = arg.Substring(5).Trim(""""c)
        Next
        outFile = Path.GetFullPath(outFile)

        ' The assembly is named after the output file and versioned as the library, as TlbImp does.
        Dim name As New AssemblyName(Path.GetFileNameWithoutExtension(outFile)) With {.Version = New Version(tlb.Major, tlb.Minor, 0, 0)}
        Dim asm = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, Path.GetDirectoryName(outFile))
        asm.DefineDynamicModule(name.Name, Path.GetFileName(outFile))
        asm.SetCustomAttribute(New CustomAttributeBuilder(GetType(ImportedFromTypeLibAttribute).GetConstructor({GetType(String)}), {tlb.Name}))
        asm.SetCustomAttribute(New CustomAttributeBuilder(GetType(GuidAttribute).GetConstructor({GetType(String)}), {tlb.Guid.ToString()}))
        asm.SetCustomAttribute(New CustomAttributeBuilder(GetType(TypeLibVersionAttribute).GetConstructor({GetType(Integer), GetType(Integer)}), {tlb.Major, tlb.Minor}))
        asm.Save(Path.GetFileName(outFile))
        Console.WriteLine("Type library imported to " & outFile)
        Return 0
    End Function
End Module

''' <summary>
''' The library attributes of an MSFT type library: the header (0x54 bytes) holds posguid at 0x08,
''' version at 0x18 (major in the low word, minor in the high word), varflags at 0x14, the number
''' of type infos at 0x20 and NameOffset at 0x38. The segment directory (15 entries of offset,
''' length and two reserved ints) follows the header, a help DLL offset when varflags has 0x100,
''' and one offset per type info; its 6th entry is the GUID table, its 8th the name table, whose
''' entries are hreftype, next hash and length (low byte), then the name.
''' </summary>
Public Class TypeLibHeader
    Public Name As String, Guid As Guid, Major, Minor As Integer

    ''' <summary>
    ''' Finds the index-th type library (1 = first) in data, a .tlb or a .dll/.ocx carrying it as a
    ''' resource, by its "MSFT" signature; Nothing when there is none.
    ''' </summary>
    Public Shared Function Read(data As Byte(), index As Integer) As TypeLibHeader
        For start = 0 To data.Length - &H54
            If BitConverter.ToInt32(data, start) = &H5446534D AndAlso BitConverter.ToInt32(data, start + 4) = &H10002 Then
                index -= 1
                If index = 0 Then Return ReadAt(data, start)
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function ReadAt(data As Byte(), start As Integer) As TypeLibHeader
        ' Offsets in the type library count from its own start.
        Dim int = Function(offset As Integer) BitConverter.ToInt32(data, start + offset)
        Dim segDir = &H54 + If((int(&H14) And &H100) <> 0, 4, 0) + int(&H20) * 4
        Dim nameAt = int(segDir + 7 * 16) + int(&H38)
        Return New TypeLibHeader With {
            .Major = int(&H18) And &HFFFF,
            .Minor = (int(&H18) >> 16) And &HFFFF,
            .Guid = New Guid(data.Skip(start + int(segDir + 5 * 16) + int(&H8)).Take(16).ToArray()),
            .Name = Text.Encoding.ASCII.GetString(data, start + nameAt + 12, data(start + nameAt + 8))}
    End Function
End Class
