' Stands in for TlbImp.exe, the Windows SDK's type library importer, which does not exist on Linux.
' The engine runs it as VBProjectReference.CreateInteropAssembly runs TlbImp: the current directory
' is the interop cache folder, the first argument is the type library file (a trailing "\<n>"
' picks the n-th library in the file), then "/keyfile:..." or the options of an importtypelib
' pragma. It reads the library's name, GUID, version and type infos from the MSFT type library in
' the file and writes <Name>.dll (or the /out: file), an assembly with the ImportedFromTypeLib, Guid
' and TypeLibVersion attributes that declares the library's interfaces and coclasses with their
' GUIDs (no members), then prints "Type library imported to <file>".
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
        Dim [module] = asm.DefineDynamicModule(name.Name, Path.GetFileName(outFile))
        asm.SetCustomAttribute(New CustomAttributeBuilder(GetType(ImportedFromTypeLibAttribute).GetConstructor({GetType(String)}), {tlb.Name}))
        asm.SetCustomAttribute(New CustomAttributeBuilder(GetType(GuidAttribute).GetConstructor({GetType(String)}), {tlb.Guid.ToString()}))
        asm.SetCustomAttribute(New CustomAttributeBuilder(GetType(TypeLibVersionAttribute).GetConstructor({GetType(Integer), GetType(Integer)}), {tlb.Major, tlb.Minor}))
        DefineTypes([module], tlb)
        asm.Save(Path.GetFileName(outFile))
        Console.WriteLine("Type library imported to " & outFile)
        Return 0
    End Function

    ''' <summary>
    ''' Declares the types as TlbImp does, in the library's namespace: each interface and
    ''' dispinterface as a ComImport interface with its Guid; for each coclass C, the interface C
    ''' with the Guid of C's default interface and CoClass(CClass), and the class CClass with C's
    ''' Guid and ComSourceInterfaces naming C's default source interface.
    ''' </summary>
    Private Sub DefineTypes([module] As ModuleBuilder, tlb As TypeLibHeader)
        Dim ns = tlb.Name & "."
        Dim interfaceAttributes = TypeAttributes.Public Or TypeAttributes.Interface Or TypeAttributes.Abstract Or TypeAttributes.Import
        Dim guid = Function(value As Guid) New CustomAttributeBuilder(GetType(GuidAttribute).GetConstructor({GetType(String)}), {value.ToString().ToUpper()})
        Dim interfaces As New Dictionary(Of ComTypeInfo, Type)
        For Each info In tlb.Types.Where(Function(t) t.Kind <> ComTypes.TYPEKIND.TKIND_COCLASS)
            Dim tb = [module].DefineType(ns & info.Name, interfaceAttributes)
            tb.SetCustomAttribute(guid(info.Guid))
            interfaces(info) = tb.CreateType()
        Next
        For Each info In tlb.Types.Where(Function(t) t.Kind = ComTypes.TYPEKIND.TKIND_COCLASS)
            Dim cls = [module].DefineType(ns & info.Name & "Class", TypeAttributes.Public Or TypeAttributes.Import)
            cls.SetCustomAttribute(guid(info.Guid))
            cls.DefineConstructor(MethodAttributes.Public, CallingConventions.Standard, Type.EmptyTypes).SetImplementationFlags(MethodImplAttributes.InternalCall Or MethodImplAttributes.Runtime)
            If info.SourceInterface IsNot Nothing Then
                cls.SetCustomAttribute(New CustomAttributeBuilder(GetType(ComSourceInterfacesAttribute).GetConstructor({GetType(String)}), {ns & info.SourceInterface.Name}))
            End If
            If info.DefaultInterface IsNot Nothing Then
                Dim coclassInterface = [module].DefineType(ns & info.Name, interfaceAttributes, Nothing, {interfaces(info.DefaultInterface)})
                coclassInterface.SetCustomAttribute(guid(info.DefaultInterface.Guid))
                coclassInterface.SetCustomAttribute(New CustomAttributeBuilder(GetType(CoClassAttribute).GetConstructor({GetType(Type)}), {cls}))
                cls.AddInterfaceImplementation(coclassInterface.CreateType())
            End If
            cls.CreateType()
        Next
    End Sub
End Module

''' <summary>
''' The library attributes of an MSFT type library: the header (0x54 bytes) holds posguid at 0x08,
''' version at 0x18 (major in the low word, minor in the high word), varflags at 0x14, the number
''' of type infos at 0x20 and NameOffset at 0x38. The segment directory (15 entries of offset,
''' length and two reserved ints) follows the header, a help DLL offset when varflags has 0x100,
''' and one offset per type info; its 1st entry is the type info table, its 4th the reference
''' table, its 6th the GUID table, its 8th the name table, whose entries are hreftype, next hash
''' and length (low byte), then the name. A type info (0x64 bytes) holds its kind in the low bits
''' at 0x00, posguid at 0x2C, NameOffset at 0x34, the number of implemented interfaces at 0x4C and,
''' for a coclass, the offset of its first reference at 0x54; a reference holds the hreftype (the
''' offset of a type info in its table), the IMPLTYPEFLAGS and, at 0x0C, the next reference.
''' </summary>
Public Class TypeLibHeader
    Public Name As String, Guid As Guid, Major, Minor As Integer, Types As New List(Of ComTypeInfo)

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
        Dim guids = start + int(segDir + 5 * 16), names = start + int(segDir + 7 * 16)
        Dim guidAt = Function(offset As Integer) New Guid(New ArraySegment(Of Byte)(data, guids + offset, 16).ToArray())
        Dim nameAt = Function(offset As Integer) Text.Encoding.ASCII.GetString(data, names + offset + 12, data(names + offset + 8))
        Dim tlb As New TypeLibHeader With {
            .Major = int(&H18) And &HFFFF,
            .Minor = (int(&H18) >> 16) And &HFFFF,
            .Guid = guidAt(int(&H8)),
            .Name = nameAt(int(&H38))}

        ' Interfaces, dispinterfaces and coclasses by hreftype, then each coclass's default and
        ' default source interface among them.
        Dim types As New Dictionary(Of Integer, ComTypeInfo)
        For href = 0 To (int(&H20) - 1) * &H64 Step &H64
            Dim at = int(segDir) + href, kind = CType(int(at) And &HF, ComTypes.TYPEKIND)
            If kind = ComTypes.TYPEKIND.TKIND_INTERFACE OrElse kind = ComTypes.TYPEKIND.TKIND_DISPATCH OrElse kind = ComTypes.TYPEKIND.TKIND_COCLASS Then
                types(href) = New ComTypeInfo With {.Kind = kind, .Name = nameAt(int(at + &H34)), .Guid = guidAt(int(at + &H2C))}
            End If
        Next
        For Each entry In types.Where(Function(t) t.Value.Kind = ComTypes.TYPEKIND.TKIND_COCLASS)
            Dim at = int(segDir) + entry.Key, reference = int(at + &H54)
            For n = 1 To BitConverter.ToInt16(data, start + at + &H4C)
                Dim ref = int(segDir + 3 * 16) + reference, implemented As ComTypeInfo = Nothing
                types.TryGetValue(int(ref), implemented)
                Select Case int(ref + 4) And 3
                    Case ComTypes.IMPLTYPEFLAGS.IMPLTYPEFLAG_FDEFAULT : entry.Value.DefaultInterface = implemented
                    Case ComTypes.IMPLTYPEFLAGS.IMPLTYPEFLAG_FDEFAULT Or ComTypes.IMPLTYPEFLAGS.IMPLTYPEFLAG_FSOURCE : entry.Value.SourceInterface = implemented
                End Select
                reference = int(ref + &HC)
            Next
        Next
        tlb.Types.AddRange(types.Values)
        Return tlb
    End Function
End Class

''' <summary>An interface, dispinterface or coclass of the library.</summary>
Public Class ComTypeInfo
    Public Kind As ComTypes.TYPEKIND, Name As String, Guid As Guid, DefaultInterface, SourceInterface As ComTypeInfo
End Class
