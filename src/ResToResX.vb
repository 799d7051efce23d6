' Converts a compiled Win32 .res file into one or more .resx files. The linker wraps the .res in a
' temporary resource-only DLL, which is loaded as a module. Nested native enumeration callbacks
' then group every resource by language. Each language's resources are written to a .resx file
' through a ResXResourceWriter. Bitmaps, icon and cursor groups and string tables are rebuilt as
' managed objects or strings, and anything else is stored as raw bytes. The instance fields carry
' state from the enumeration pass to the writing pass, so one instance serves exactly one
' conversion.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

Friend Class ResToResX

    ''' <summary>
    ''' Returns False on any failure, including a missing linker or a bad input file. Errors on
    ''' single resources are caught and reported inside the conversion, so they still give True.
    ''' </summary>
    Public Shared Function Convert(res As String, resX As String) As Boolean
        Try
            ' Drops the extension so culture suffixes can be inserted: "C:\out\Form1.resx" becomes
            ' "C:\out\Form1", and a later language file becomes "C:\out\Form1.en-US.resx".
            Dim resXname As String = Path.Combine(Path.GetDirectoryName(resX), Path.GetFileNameWithoutExtension(resX))
            ' A fresh instance is needed because the language table and flags in the fields build
            ' up during one enumeration.
            Dim obj As New ResToResX()
            obj.PerformConversions(res, resXname)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Performs the conversions.
    ''' </summary>
    Private Sub PerformConversions(resFileName As String, resxFileName As String)

        ' The name is reserved first so the linker can write to it. The returned FileDelete
        ' deletes the DLL when the Using block ends, after conversion has finished.
        Dim dllName As String = CreateDLLFileName()
        Using dllFile As FileDelete = CreateDLLFile(resFileName, dllName)
            DoConvert(dllName, resxFileName)
        End Using

    End Sub

    ''' <summary>
    ''' Performs the conversions.
    ''' </summary>
    Private Sub DoConvert(inputName As String, outputNameNoExt As String)

        ' Stored in a field because ConvertLanguage is reached only after the enumeration, which
        ' has no way to pass it along.
        _outputNameNoExt = outputNameNoExt
        ' The module must stay loaded through the writing loop as well. The pointers held by each
        ' ResItem point into the loaded image and become invalid after FreeLibrary.
        Using hModule = New ModuleLoader(inputName)
            ' Walks types, then names per type, then languages per name, and fills _langTable.
            ' Every resource is collected before any file is written, so _singleLang and
            ' _defaultLanguages are final when FilenameCulture reads them.
            Win32API.EnumResourceTypes(hModule.Handle, AddressOf ResTypeCallBack, IntPtr.Zero)

            ' One .resx file is produced per language key found during enumeration.
            For Each langSet In _langTable
                ConvertLanguage(langSet.Key, langSet.Value)
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Called once per resource type. It starts the name enumeration for that type and passes the
    ''' same module handle down.
    ''' </summary>
    Private Function ResTypeCallBack(hModule As IntPtr, szType As IntPtr, lParam As IntPtr) As Int32
        Win32API.EnumResourceNames(hModule, szType, AddressOf ResNameCallBack, IntPtr.Zero)
        ' A nonzero return tells the native enumerator to continue with the next type.
        Return -1
    End Function

    ''' <summary>
    ''' Called once per resource name within a type. It goes one level deeper to enumerate the
    ''' languages of that name.
    ''' </summary>
    Private Function ResNameCallBack(hModule As IntPtr, szType As IntPtr, szName As IntPtr, lParam As IntPtr) As Int32
        Win32API.EnumResourceLanguages(hModule, szType, szName, AddressOf ResLanguageCallBack, IntPtr.Zero)
        Return -1
    End Function

    ''' <summary>
    ''' The innermost callback, run once per type/name/language triple. It records the resource
    ''' under its language and updates the flags that decide file names.
    ''' </summary>
    Private Function ResLanguageCallBack(hModule As IntPtr, szType As IntPtr, szName As IntPtr, langId As UShort, lParam As IntPtr) As Int32
        Dim item As New ResItem(hModule, szType, szName, langId)

        ' The first language seen replaces the &HFFFF sentinel. A later, different language marks
        ' the file as multilingual, after which _prevLang is no longer updated.
        If _prevLang <> langId AndAlso _prevLang <> &HFFFF Then
            _singleLang = False
        Else
            _prevLang = langId
        End If

        ' Each known default language sets its own bit, so several can be present at once.
        ' FilenameCulture later picks one of them by a fixed priority.
        If langId = 0 Then
            _defaultLanguages = _defaultLanguages Or DEFAULTLANG.L0
        ElseIf langId = LANGIDS.USER_DEFAULT Then
            _defaultLanguages = _defaultLanguages Or DEFAULTLANG.L1024
        ElseIf langId = LANGIDS.SYSTEM_DEFAULT Then
            _defaultLanguages = _defaultLanguages Or DEFAULTLANG.L2048
        ElseIf langId = LANGIDS.EN_US Then
            _defaultLanguages = _defaultLanguages Or DEFAULTLANG.L1033
        End If

        ' The current UI culture also counts as a default candidate, for example when it equals
        ' one of the resource languages.
        If CultureInfo.CurrentUICulture.LCID = langId Then
            _defaultLanguages = _defaultLanguages Or DEFAULTLANG.LMachineDefault
        End If

        ' The first resource in a language creates its list, and later resources of that language
        ' are appended in enumeration order.
        If Not _langTable.ContainsKey(langId) Then
            _langTable.Add(langId, New List(Of ResItem)())
        End If

        _langTable(langId).Add(item)
        Return -1
    End Function

    ''' <summary>
    ''' Writes every resource of one language into a single .resx file. A failure in one item is
    ''' reported and skipped, so the rest of the file is still written.
    ''' </summary>
    Private Sub ConvertLanguage(langId As UShort, list As List(Of ResItem))
        ' FilenameCulture returns an empty suffix for the chosen default language or when only one
        ' language exists. Those resources go into the plain base-name file.
        Dim fileName As String = _outputNameNoExt & FilenameCulture(langId) & ".resx"

        Using writer As New ResXResourceWriter(fileName)
            ' The writer is shared through a field so the per-type Convert methods can add entries
            ' without taking it as a parameter. It is only valid inside this Using block.
            _writer = writer

            For Each item As ResItem In list
                Try
                    ' Switch based on the resource type
                    Select Case item.TypePtr.ToInt32()
                        ' Single icons and cursors are left out on purpose. They are pulled in
                        ' through their group resources by ConvertGroup instead.
                        Case RESTYPE.ICON, RESTYPE.CURSOR
                            ' single icon or cursor.
                        Case RESTYPE.BITMAP
                            ConvertBitmap(item)
                        Case RESTYPE.MENU, RESTYPE.DIALOG
                            ' Keep as-is
                            ConvertCustom(item)
                        Case RESTYPE.GROUP_CURSOR, RESTYPE.GROUP_ICON
                            ConvertGroup(item)
                        Case RESTYPE.STRING
                            ConvertStrings(item)
                        Case Else
                            ' Unknown.  Just dump the contents of the resource
                            ConvertCustom(item)
                    End Select
                Catch ex As Exception
                    ' The exception is written to the console with the resource's type_name key,
                    ' and the loop goes on with the next item.
                    ReportConvertError(item, ex)
                End Try
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Tells the two DIB header layouts apart by their first field, a self-reported header size.
    ''' Only a value equal to the 40-byte BITMAPINFOHEADER counts as the newer form, and anything
    ''' else is read as a core header.
    ''' </summary>
    Private Function IsWin30DIB(ptr As IntPtr) As Boolean
        Return Marshal.ReadInt32(ptr) = GetSize(Of Win32API.BITMAPINFOHEADER)()
    End Function

    ''' <summary>
    ''' Returns the number of bytes in the color table that follows the header, which is needed to
    ''' locate the pixel data.
    ''' </summary>
    Private Function PaletteSize(ptr As IntPtr) As UInteger
        ' Only the low 16 bits are kept. A 24-bit image with no biClrUsed reports 16777216 colors,
        ' which masks to 0, so it falls through and gets a 0-byte palette.
        Dim nColors As UShort = CUShort(DIBNumColors(ptr) And &HFFFFUI)

        ' Worked values: an 8-bit info header gives 256 × 4 = 1024 bytes. A 4-bit core header
        ' gives 16 × 3 = 48 bytes, because core color entries are 3 bytes wide.
        If nColors = 0 Then
            Dim bitCount As UShort = DIBBitCount(ptr)

            ' For 16- and 32-bit images with compression value 3, three 4-byte color masks follow
            ' the header, which gives 12 bytes.
            If bitCount = 16 OrElse bitCount = 32 Then
                If ToType(Of Win32API.BITMAPINFOHEADER)(ptr).biCompression = 3 Then
                    ' Use RGBQUAD mask
                    Return 12
                End If
            End If
        End If

        ' every other case
        Return CUInt(nColors * If(IsWin30DIB(ptr), 4, 3))
    End Function

    ''' <summary>
    ''' A bitmap resource is a DIB without the file header. This method adds a BITMAPFILEHEADER in
    ''' front so that Bitmap can decode it from a stream.
    ''' </summary>
    Private Sub ConvertBitmap(item As ResItem)
        Dim bmStream As New MemoryStream()
        Dim bmWriter As New BinaryWriter(bmStream)

        ' Create a bitmap header
        bmWriter.Write(CByte(Asc("B"c)))
        bmWriter.Write(CByte(Asc("M"c)))
        ' bfSize is the resource size plus the 14-byte packed file header.
        bmWriter.Write(CUInt(item.Size + GetSize(Of Win32API.BITMAPFILEHEADER)()))
        ' An Int32 zero covers both 2-byte reserved fields in one write.
        bmWriter.Write(0)
        ' bfOffBits is the file header plus the palette plus the DIB header size, read from the
        ' DIB's first Int32. An 8-bit info-header bitmap gives 14 + 1024 + 40 = 1078.
        bmWriter.Write(CUInt(GetSize(Of Win32API.BITMAPFILEHEADER)() + PaletteSize(item.Handle) + item.ReadInt()))

        ' copy the actual bits
        bmWriter.Write(item.ReadAllBytes())
        ' The stream is rewound because Bitmap reads from the current position.
        bmStream.Seek(0, SeekOrigin.Begin)

        Dim bm As New Bitmap(bmStream)
        AddResource("bmp", item, bm)

    End Sub

    ''' <summary>
    ''' Reads the bit depth from whichever header layout IsWin30DIB detects. The same check drives
    ''' DIBHeight, DIBWidth and DIBNumColors.
    ''' </summary>
    Private Function DIBBitCount(ptr As IntPtr) As UShort
        If IsWin30DIB(ptr) Then
            Return ToType(Of Win32API.BITMAPINFOHEADER)(ptr).biBitCount
        Else
            Return ToType(Of Win32API.BITMAPCOREHEADER)(ptr).bcBitCount
        End If
    End Function

    ''' <summary>
    ''' Info-header fields are signed 32-bit values and core-header fields are unsigned 16-bit
    ''' values. Both are widened to UInteger here.
    ''' </summary>
    Private Function DIBHeight(ptr As IntPtr) As UInteger
        If IsWin30DIB(ptr) Then
            Return CUInt(ToType(Of Win32API.BITMAPINFOHEADER)(ptr).biHeight)
        Else
            Return ToType(Of Win32API.BITMAPCOREHEADER)(ptr).bcHeight
        End If
    End Function

    ''' <summary>
    ''' An explicit nonzero biClrUsed wins. Otherwise the count comes from the bit depth, which is
    ''' also the only route for core headers.
    ''' </summary>
    Private Function DIBNumColors(ptr As IntPtr) As UInteger
        If IsWin30DIB(ptr) Then
            Dim clrUsed As UInteger = ToType(Of Win32API.BITMAPINFOHEADER)(ptr).biClrUsed
            If clrUsed <> 0 Then
                Return clrUsed
            End If
        End If

        Return GetColorsFromBits(DIBBitCount(ptr))
    End Function

    Private Function DIBWidth(ptr As IntPtr) As UInteger
        If IsWin30DIB(ptr) Then
            Return CUInt(ToType(Of Win32API.BITMAPINFOHEADER)(ptr).biWidth)
        Else
            Return ToType(Of Win32API.BITMAPCOREHEADER)(ptr).bcWidth
        End If
    End Function

    ''' <summary>
    ''' Gives 2^bits for palettized and 24-bit depths. For 16 and 32 bits it gives 0, which
    ''' PaletteSize then handles through the compression check.
    ''' </summary>
    Private Function GetColorsFromBits(nBits As Integer) As UInteger
        Select Case nBits
            Case 1
                Return &H2
            Case 4
                Return &H10
            Case 8
                Return &H100
            Case 24
                Return &H1000000
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Converts an Icon Group
    ''' </summary>
    Private Sub ConvertGroup(item As ResItem)

        ' Icon and cursor groups share one path. Only the directory entry layout and the extra
        ' cursor hotspot bytes differ.
        Dim isCursor As Boolean = item.TypePtr.ToInt32() = RESTYPE.GROUP_CURSOR
        ' Both packed directory entry structures are 16 bytes, so each file entry takes 16 bytes
        ' either way.
        Dim fullEntrySize As Integer = If(isCursor, GetSize(Of Win32API.CURSORDIRENTRY)(), GetSize(Of Win32API.ICONDIRENTRY)())

        ' The group resource starts with two 16-bit fields, then a 16-bit entry count, then the
        ' packed per-image entries that are read in the loop.
        Dim iconGroupHeader As IntPtr = item.Handle
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)

        ' Write icon dir
        iconGroupHeader += 4

        ' The image count is read after skipping the first two 16-bit fields.
        Dim count As UShort = CUShort(Marshal.ReadInt16(iconGroupHeader))
        iconGroupHeader += 2

        ' These three writes form the 6-byte file header: reserved 0, type 1, then the image
        ' count.
        bw.Write(CType(0, UShort))
        bw.Write(CType(1, UShort))
        bw.Write(count)

        Dim imageOffset As Long = ms.Position
        ' The directory area is reserved up front. With 2 images the directory covers bytes 6 to
        ' 37, and the first image's data starts at offset 38.
        ms.SetLength(imageOffset + (fullEntrySize * count))

        ' Skip icon header entries for now. We have to fill those in after we
        ' know where the image goes.
        bw.Seek(fullEntrySize * count, SeekOrigin.Current)

        Dim i As Integer = 0
        Do While i < count
            ' The current end of the stream, taken before the image bytes are written, becomes
            ' this image's data offset in its directory entry.
            Dim pos As Long = ms.Position
            Dim dataSize As UInteger
            Dim dataPtr As IntPtr

            If isCursor Then
                Dim cursorEntry = ToType(Of Win32API.CURSORRESDIR)(iconGroupHeader)
                iconGroupHeader += GetSize(Of Win32API.CURSORRESDIR)()
                ' Each group entry names a separate ICON or CURSOR resource by integer ID. It is
                ' loaded in the group's own language.
                dataPtr = item.LoadSubResource(RESTYPE.CURSOR, cursorEntry.IconCursorId, dataSize)
                ' The first 4 bytes of cursor data are dropped so the pointer lands on the DIB
                ' header. dataSize is cut to match.
                dataPtr += 4 ' Skip two words in the header
                dataSize -= 4UI
            Else
                Dim iconEntry = ToType(Of Win32API.ICONRESDIR)(iconGroupHeader)
                iconGroupHeader += GetSize(Of Win32API.ICONRESDIR)()
                dataPtr = item.LoadSubResource(RESTYPE.ICON, iconEntry.IconCursorId, dataSize)
            End If

            ' The image bytes are copied into the stream as a whole. The directory entry is then
            ' filled in from the DIB header fields at the same pointer.
            Dim data = New Byte(CInt(dataSize) - 1) {}
            Marshal.Copy(dataPtr, data, 0, CInt(dataSize))
            bw.Write(data)

            ' Saved so the writer can come back here after filling in the directory entry, ready
            ' for the next image.
            Dim nextImage As Long = ms.Position

            ' And write the data into the appropriate place.
            bw.Seek(CInt(imageOffset) + (i * fullEntrySize), SeekOrigin.Begin)
            ' Width and height are cut to a byte in the directory entry.
            bw.Write(CType(DIBWidth(dataPtr), Byte))
            ' A DIB height covers both the color image and the mask, so it is halved: a 32×32 icon
            ' stores 64 and gets 32 here.
            bw.Write(CType(DIBHeight(dataPtr) / 2, Byte))
            ' A color count of 256 becomes 0 after masking, and 16 stays 16.
            bw.Write(CType(DIBNumColors(dataPtr) And &HFF, Byte))
            bw.Write(CType(0, Byte))
            bw.Write(CType(0, UShort))
            bw.Write(CType(0, UShort))

            ' The size and offset fields let the reader find this image's bytes. They must match
            ' what was actually written above.
            bw.Write(dataSize)
            bw.Write(CType(pos, UInteger))
            ' Returns to the end of the data so the next image is appended after this one.
            bw.Seek(CInt(nextImage), SeekOrigin.Begin)

            i += 1
        Loop

        ms.Seek(0, SeekOrigin.Begin)
        ' Icon reads the rebuilt stream, which is why the directory has to be complete before the
        ' rewind.
        Dim ico As New Icon(ms)

        AddResource(If(isCursor, "cur", "ico"), item, ico)
    End Sub

    ''' <summary>
    ''' A STRING resource holds one block of 16 strings. Each string becomes an entry keyed "str"
    ''' plus its string ID, and empty slots are skipped.
    ''' </summary>
    Private Sub ConvertStrings(item As ResItem)

        Dim nameId As IntPtr = item.NamePtr

        ' Strings are stored in 16 string blocks.  The low block is the low
        ' 4 bits of the string id.
        Dim id As Int32 = (CInt(nameId) - 1) * 16

        ' The block is looked up directly by its integer name in the item's language, without
        ' going through ResItem.Handle.
        Dim resInfo As IntPtr = Win32API.FindResourceEx(item.hModule, item.TypePtr, nameId, item.LangId)
        Dim data As IntPtr = Win32API.LockResource(Win32API.LoadResource(item.hModule, resInfo))
        Dim size As Int32 = CInt(Win32API.SizeofResource(item.hModule, resInfo))
        Dim dataEnd As IntPtr = data + size

        ' The 100-character buffer is reused across strings and replaced only when a string does
        ' not fit.
        Dim buffer = New [Char](99) {}

        ' Each slot is a 16-bit character count followed by that many UTF-16 characters. The loop
        ' runs until the resource's byte size is used up.
        Do While (data.ToInt64() < dataEnd.ToInt64())
            Dim length As UShort = CUShort(Marshal.ReadInt16(data))
            ' strings are counted words followed by the unicode characters
            data += 2

            ' An empty slot still advances the ID below. With block name 2, the IDs run from 16 to
            ' 31, whatever gaps there are.
            If (length <> 0) Then
                ' The new buffer is sized length+1, so a string of exactly that length fits.
                If (buffer.Length <= length) Then
                    buffer = New [Char](length) {}
                End If

                Marshal.Copy(data, buffer, 0, length)
                data += 2 * length
                Dim str As String = New [String](buffer, 0, length)
                ' For example, the third slot of block 2 is written as "str18".
                _writer.AddResource("str" & id, str)
            End If

            id += 1
        Loop
    End Sub

    ''' <summary>
    ''' Converts a custom resource.
    ''' </summary>
    Private Sub ConvertCustom(item As ResItem)
        ' Stores the raw resource bytes under a key built from the type and name, so a menu with
        ' integer ID 100 gets the key "fmt4_100".
        _writer.AddResource(item.Type & "_" & item.Name, item.ReadAllBytes())
    End Sub

    ''' <summary>
    ''' Writes a line to the console and does not throw, so conversion continues. ex is typed
    ''' Object, and only an Exception gets its message printed.
    ''' </summary>
    Private Sub ReportConvertError(item As ResItem, ex As Object)
        Dim name As [String] = item.Type & "_" & item.Name
        If ex IsNot Nothing AndAlso TypeOf ex Is Exception Then
            Console.WriteLine("An error occured while converting resource '{0}': {1}", name, DirectCast(ex, Exception).Message)
        Else
            Console.WriteLine("An error occured while converting resource '{0}'.", name)
        End If
    End Sub

    ''' <summary>
    ''' Adds a resource and its name to the writer
    ''' </summary>
    Private Sub AddResource(prefix As String, item As ResItem, resource As Object)
        ' For example, bitmap ID 101 gets the key "bmp101" and an icon group named "APP" gets the
        ' key "icoAPP".
        _writer.AddResource(prefix & item.Name, resource)
    End Sub

    ''' <summary>
    ''' The native structures use Pack:=1, so these sizes have no padding: 14 for the file header
    ''' and 40 for the info header.
    ''' </summary>
    Private Function GetSize(Of T)() As Int32
        Return Marshal.SizeOf(GetType(T))
    End Function

    ''' <summary>
    ''' Copies a structure out of unmanaged memory at ptr. Later changes to the returned value do
    ''' not write back to the resource.
    ''' </summary>
    Private Function ToType(Of T)(ptr As IntPtr) As T
        Return CType(Marshal.PtrToStructure(ptr, GetType(T)), T)
    End Function

    ''' <summary>
    ''' Returns the file name suffix for a language: empty for the chosen default, otherwise
    ''' ".ll-RR", or the decimal ID when no culture exists for it.
    ''' </summary>
    Private Function FilenameCulture(langId As UShort) As String

        ' When every resource shares one language, no suffix is used at all.
        If Not _singleLang Then
            Dim culture As CultureInfo
            Dim region As RegionInfo
            Dim str As String

            ' Both lookups must succeed. If either one fails, language 0x407 (1031) gives ".1031".
            Try
                culture = New CultureInfo(langId)
                region = New RegionInfo(langId)
                str = "." + culture.TwoLetterISOLanguageName + "-" + region.TwoLetterISORegionName
            Catch e As Exception
                str = "." + langId.ToString(CultureInfo.InvariantCulture)
            End Try

            ' Priority order for the default language: 0, then 1024, then 2048, then the machine
            ' UI culture, then 1033, then the first language asked about. With resources in 0 and
            ' 1033, 0 gets the base file and 1033 gets ".en-US".
            If (_defaultLanguages And DEFAULTLANG.L0) <> 0 Then
                If langId <> 0 Then Return str
            ElseIf (_defaultLanguages And DEFAULTLANG.L1024) <> 0 Then
                If langId <> LANGIDS.USER_DEFAULT Then Return str
            ElseIf (_defaultLanguages And DEFAULTLANG.L2048) <> 0 Then
                If langId <> LANGIDS.SYSTEM_DEFAULT Then Return str
            ElseIf (_defaultLanguages And DEFAULTLANG.LMachineDefault) <> 0 Then
                If CultureInfo.CurrentUICulture.LCID <> langId Then Return str
            Else ' if 1033 isn't in resources get the first langId
                ' Without 1033 among the languages, the default is whichever language first
                ' reaches this branch, and it is kept in _firstLangId.
                If (_defaultLanguages And DEFAULTLANG.L1033) <> DEFAULTLANG.L1033 Then
                    ' if we've already seen resources in langId...
                    If _firstLangId <> &HFFFF Then
                        If langId <> _firstLangId Then Return str
                    Else
                        _firstLangId = langId
                    End If
                ElseIf langId <> LANGIDS.EN_US Then
                    Return str
                End If
            End If
        End If

        ' Reached in the single-language case and for the one language chosen as default.
        Return String.Empty
    End Function

    ''' <summary>
    ''' GetTempFileName creates an empty file to reserve the name. ".dll" is added for the linker
    ''' output, and the placeholder file is deleted.
    ''' </summary>
    Private Function CreateDLLFileName() As String
        Dim tempFileName As String = Path.GetTempFileName()
        Dim dllName As String = tempFileName & ".dll"
        File.Delete(tempFileName)
        Return dllName
    End Function

    ''' <summary>
    ''' Links the .res file into a resource-only x86 DLL with no entry point so it can be loaded and
    ''' enumerated. The returned object deletes that DLL when disposed.
    ''' </summary>
    Private Function CreateDLLFile(inputName As String, dllName As String) As FileDelete

        Dim envLoc As String = Nothing
        Dim link As String = FindLinkLocation(envLoc)

        ' Set up the start info.

        Const args = "/dll /noentry /machine:IX86 /out:""{0}"" ""{1}"""
        ' Both paths are quoted so spaces in temp or input paths survive on the command line.
        Dim cmdLine As String = String.Format(args, dllName, inputName)
        Dim startInfo As New ProcessStartInfo(link, cmdLine)

        startInfo.CreateNoWindow = True
        startInfo.RedirectStandardOutput = True
        startInfo.RedirectStandardInput = True
        startInfo.UseShellExecute = False

        ' Update the PATH so it will work with other languages without coming
        ' from a developer command prompt.

        Dim lastCharIndex As Integer = If(envLoc Is Nothing, 0, envLoc.Length)
        ' A trailing backslash is removed before the directory is added to PATH.
        If envLoc IsNot Nothing AndAlso lastCharIndex > 0 AndAlso envLoc.EndsWithChar("\"c) Then
            envLoc = envLoc.Substring(0, lastCharIndex - 1)
        End If

        ' This starts from the current process's PATH as copied into the start info. The extra
        ' directories are appended so the linker can find helper tools such as cvtres.exe.
        Dim newPath As String = startInfo.EnvironmentVariables("PATH")

        Dim localDir As String = Nothing

        Try
            ' The directory of the assembly that defines Types.Integer is added. Any failure just
            ' leaves it out.
            localDir = Directory.GetParent(Types.[Integer].Assembly.Location).FullName
        Catch
        End Try

        Dim appDir As String = FindInstallDir()

        ' set the new path.
        If envLoc IsNot Nothing Then newPath += ";" & envLoc
        If localDir IsNot Nothing Then newPath += ";" & localDir
        If appDir IsNot Nothing Then newPath += ";" & appDir
        startInfo.EnvironmentVariables("PATH") = newPath

        Dim linker As Process

        Try
            ' Any start failure is turned into an exception, which Convert catches and reports as
            ' False.
            linker = Process.Start(startInfo)
        Catch
            Throw New Exception("Unable to create temporary dll file.  Do link.exe and cvtres.exe exist on the path?")
        End Try

        ' Standard output is read asynchronously into LogHelper, so a full pipe cannot block the
        ' linker while this thread waits for it to exit.
        Dim log As New LogHelper(linker.StandardOutput.CurrentEncoding, linker.StandardOutput.BaseStream)
        linker.StandardOutput.BaseStream.BeginRead(log.Buffer, 0, log.Buffer.Length, AddressOf log.OnStandardOutputAvailable, Nothing)

        ' Wait for the transform to complete.

        linker.WaitForExit()

        ' Exit code 0 means the DLL was written. Only then is a deleter returned for
        ' PerformConversions to dispose.
        If linker.ExitCode = 0 Then
            Return New FileDelete(dllName)
        End If

        ' A missing input file gets its own message before the generic error.
        If Not File.Exists(inputName) Then
            Throw New Exception("Input file does not exist.")
        End If

        ' now try to get the error into a string.  We have to require the
        ' event proc to go off because we want to make sure we drain all
        ' the info from the stream.

        Thread.Sleep(1)
        ' The short sleep gives the pending read callback a chance to append the last output
        ' before the log is printed.
        Console.Out.WriteLine(log.Log)
        Throw New Exception("Unable to convert input file to a dll file.  Is the input a proper .res file?")
    End Function

    ''' <summary>
    ''' Returns the linker path. Through the ByRef argument it also gives the environment directory
    ''' from the setup registry key, or an empty string if that lookup fails.
    ''' </summary>
    Private Function FindLinkLocation(ByRef EnvironmentLocation As String) As String

        Dim link As String = FindExeInSeveralPlaces(LINK_EXE_FILENAME)
        Dim cvtresExecutable As String = FindExeInSeveralPlaces(CVTRES_EXE_FILENAME)

        If link Is Nothing OrElse cvtresExecutable Is Nothing Then
            Throw New Exception("One or more required components could not be found.  Your installation may be corrupt.")
        End If

        Try
            ' Any missing key ends up in the Catch, since OpenSubKey returns Nothing and the next
            ' call then fails.
            Using setupKey = Registry.LocalMachine.OpenSubKey(EditionHelper.GetRegistryHive() & "\Setup")
                Using vsKey = setupKey.OpenSubKey("VS")
                    EnvironmentLocation = CStr(vsKey.GetValue("EnvironmentDirectory"))
                End Using
            End Using
        Catch
            EnvironmentLocation = String.Empty
        End Try

        Return link
    End Function

    ''' <summary>
    ''' Looks for the executable in this order: beside the running assembly, under the VC product
    ''' bin folder, under the VS product's VC\bin folder, then beside the Types.Integer assembly.
    ''' The first existing file wins.
    ''' </summary>
    Private Function FindExeInSeveralPlaces(exeName As String) As String

        Try
            Dim fullPath As String
            Dim setupDir As String

            Try
                ' A copy shipped beside the running assembly takes precedence over any
                ' registry-based location.
                fullPath = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), exeName)
                If File.Exists(fullPath) Then Return fullPath
            Catch
            End Try

            Try
                Try
                    ' A missing key or value lands in the Catch, which sets the path to Nothing so
                    ' the File.Exists check is skipped.
                    Using setupKey = Registry.LocalMachine.OpenSubKey(EditionHelper.GetRegistryHive() & "\Setup")
                        Using vcKey = setupKey.OpenSubKey("VC")
                            fullPath = Path.Combine(CStr(vcKey.GetValue("ProductDir")), "bin")
                            fullPath = Path.Combine(fullPath, exeName)
                        End Using
                    End Using
                Catch
                    fullPath = Nothing
                End Try

                If fullPath IsNot Nothing AndAlso File.Exists(fullPath) Then Return fullPath
            Catch
            End Try

            Try
                Try
                    ' This is the same pattern again under the other setup key, with "VC\bin"
                    ' added below its product directory.
                    Using setupKey = Registry.LocalMachine.OpenSubKey(EditionHelper.GetRegistryHive() & "\Setup")
                        Using vsKey = setupKey.OpenSubKey("VS")
                            setupDir = CStr(vsKey.GetValue("ProductDir"))
                            setupDir = Path.Combine(setupDir, "VC\bin")
                            fullPath = Path.Combine(setupDir, exeName)
                        End Using
                    End Using
                Catch
                    fullPath = Nothing
                End Try

                If fullPath IsNot Nothing AndAlso File.Exists(fullPath) Then Return fullPath
            Catch
            End Try

            Try
                Try
                    ' The last candidate is the directory of the assembly that defines
                    ' Types.Integer.
                    fullPath = Path.Combine(Directory.GetParent(Types.[Integer].Assembly.Location).FullName, exeName)
                Catch
                    fullPath = Nothing
                End Try

                If fullPath IsNot Nothing AndAlso File.Exists(fullPath) Then Return fullPath
            Catch
            End Try

        Catch
        End Try
        ' Reached only when every candidate fails, so callers never get Nothing back from this
        ' method.
        Throw New FileNotFoundException(exeName + " does not exist.  Your installation may be corrupt.")

    End Function

    ''' <summary>
    ''' Reads InstallDir from the registry hive chosen by EditionHelper and removes a trailing
    ''' backslash. It returns Nothing if the key or value cannot be read.
    ''' </summary>
    Private Function FindInstallDir() As String
        Dim installDir As String

        Try
            Dim regHive = EditionHelper.GetRegistryHive()

            Using hive As RegistryKey = Registry.LocalMachine.OpenSubKey(regHive, False)
                installDir = CStr(hive.GetValue("InstallDir"))
            End Using

            ' A missing value leaves installDir as Nothing, and this call then throws into the
            ' Catch, which yields Nothing.
            If installDir.EndsWithChar("\"c) Then
                installDir = installDir.Substring(0, installDir.Length - 1)
            End If
        Catch
            installDir = Nothing
        End Try

        Return installDir
    End Function

#Region "members"

    ''' <summary>
    ''' Holds the &amp;HFFFF sentinel until FilenameCulture picks a fallback default language.
    ''' </summary>
    Private _firstLangId As UShort = &HFFFF
    ''' <summary>
    ''' Holds the &amp;HFFFF sentinel until the first enumerated language is recorded.
    ''' </summary>
    Private _prevLang As UShort = &HFFFF
    ''' <summary>
    ''' Starts True and becomes False once a second distinct language is seen during enumeration.
    ''' </summary>
    Private _singleLang As Boolean = True
    ''' <summary>
    ''' A bit set of the DEFAULTLANG values seen among the resource languages. It is built during
    ''' enumeration and read when choosing file names.
    ''' </summary>
    Private _defaultLanguages As DEFAULTLANG
    Private _outputNameNoExt As String
    ''' <summary>
    ''' Valid only while ConvertLanguage's Using block is running.
    ''' </summary>
    Private _writer As ResXResourceWriter

    Private Const CVTRES_EXE_FILENAME As String = "cvtres.exe"
    Private Const LINK_EXE_FILENAME As String = "link.exe"

    ''' <summary>
    ''' Maps each language ID to its resources in enumeration order. Iterating it drives one output
    ''' file per key.
    ''' </summary>
    Private ReadOnly _langTable As New Dictionary(Of UShort, List(Of ResItem))
#End Region

    ''' <summary>
    ''' Bit flags, one for each default-language candidate, combined with Or in the language
    ''' callback.
    ''' </summary>
    Public Enum DEFAULTLANG As Integer
        NONE = &H0
        L0 = &H1
        L1024 = &H2
        L2048 = &H4
        L1033 = &H8
        LMachineDefault = &H10
    End Enum

    ''' <summary>
    ''' In decimal these are 2048, 1024 and 1033, the IDs the L2048, L1024 and L1033 flags refer to.
    ''' </summary>
    Public Enum LANGIDS As Integer
        SYSTEM_DEFAULT = &H800
        USER_DEFAULT = &H400
        EN_US = &H409
    End Enum

    ''' <summary>
    ''' The standard integer Win32 resource type IDs, compared against the type pointer values
    ''' passed to the enumeration callbacks.
    ''' </summary>
    Public Enum RESTYPE As Integer
        CURSOR = 1
        BITMAP = 2
        ICON = 3
        MENU = 4
        DIALOG = 5
        [STRING] = 6
        FONTDIR = 7
        FONT = 8
        ACCELERATOR = 9
        RCDATA = 10
        MESSAGETABLE = 11
        GROUP_CURSOR = 12
        GROUP_ICON = 14
        VERSION = 16
        DLGINCLUDE = 17
        PLUGPLAY = 19
        VXD = 20
        ANICURSOR = 21
        ANIICON = 22
    End Enum

    ''' <summary>
    ''' kernel32 declarations using the ANSI entry points, so string type and name pointers are
    ''' single-byte strings. The packed layouts match the in-memory resource formats.
    ''' </summary>
    Public Class Win32API

        Public Const LANG_ID_UNSPECIFIED As UShort = &HFFFF

        Public Delegate Function ResTypeDelegate(hModule As IntPtr, szType As IntPtr, lParam As IntPtr) As Int32

        ''' <summary>
        ''' Each Enum call invokes its delegate once per item and stops early if the delegate
        ''' returns zero.
        ''' </summary>
        Public Declare Ansi Function EnumResourceTypes Lib "kernel32" Alias "EnumResourceTypesA" (hModule As IntPtr, del As ResTypeDelegate, lParam As IntPtr) As Int32

        Public Delegate Function ResNameDelegate(hModule As IntPtr, szType As IntPtr, szName As IntPtr, lParam As IntPtr) As Int32

        Public Declare Ansi Function EnumResourceNames Lib "kernel32" Alias "EnumResourceNamesA" (hModule As IntPtr, szType As IntPtr, del As ResNameDelegate, lParam As IntPtr) As Int32

        Public Delegate Function ResLanguageDelegate(hModule As IntPtr, szType As IntPtr, szName As IntPtr, langId As UShort, lParam As IntPtr) As Int32

        Public Declare Ansi Function EnumResourceLanguages Lib "kernel32" Alias "EnumResourceLanguagesA" (hModule As IntPtr, szType As IntPtr, szName As IntPtr, del As ResLanguageDelegate, lParam As IntPtr) As Int32

        Public Declare Ansi Function FindResourceEx Lib "kernel32" Alias "FindResourceExA" (hModule As IntPtr, szType As IntPtr, szName As IntPtr, wLangId As UShort) As IntPtr

        Public Declare Ansi Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (lpFileName As [String]) As IntPtr

        Public Declare Ansi Function LoadResource Lib "kernel32" (hModule As IntPtr, hRes As IntPtr) As IntPtr

        Public Declare Ansi Function LockResource Lib "kernel32" (hResData As IntPtr) As IntPtr

        Public Declare Ansi Function SizeofResource Lib "kernel32" (hModule As IntPtr, hRes As IntPtr) As UInt32

        Public Declare Ansi Function FreeLibrary Lib "kernel32" (hModule As IntPtr) As Boolean

        ''' <summary>
        ''' Packed to 14 bytes, and only its size is used, when ConvertBitmap writes the same fields
        ''' by hand.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure BITMAPFILEHEADER
            Public bfType As UShort
            Public bfSize As UInt32
            Public bfReserved1 As UShort
            Public bfReserved2 As UShort
            Public bfOffBits As UInt32
        End Structure

        ''' <summary>
        ''' The 40-byte header whose size IsWin30DIB compares against the first field of a DIB.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure BITMAPINFOHEADER
            Public biSize As UInt32
            Public biWidth As Int32
            Public biHeight As Int32
            Public biPlanes As UShort
            Public biBitCount As UShort
            Public biCompression As UInt32
            Public biSizeImage As UInt32
            Public biXPelsPerMeter As Int32
            Public biYPelsPerMeter As Int32
            Public biClrUsed As UInt32
            Public biClrImportant As UInt32
        End Structure

        ''' <summary>
        ''' The older 12-byte header, with 16-bit width and height.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure BITMAPCOREHEADER
            Public bcSize As UInt32
            Public bcWidth As UShort
            Public bcHeight As UShort
            Public bcPlanes As UShort
            Public bcBitCount As UShort
        End Structure

        ''' <summary>
        ''' A 14-byte packed entry in a cursor group resource. Only IconCursorId is used, to load
        ''' the cursor image.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure CURSORRESDIR
            Public Width As UShort
            Public Height As UShort
            Public Planes As UShort
            Public BitCount As UShort
            Public BytesInRes As UInt32
            Public IconCursorId As UShort
        End Structure

        ''' <summary>
        ''' 16 bytes per entry in the output directory. ConvertGroup writes the fields one by one
        ''' and uses only this size.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure CURSORDIRENTRY
            Public nWidth As Byte
            Public nHeight As Byte
            Public wReserved As UShort
            Public curXHotspot As UShort
            Public curYHotspot As UShort
            Public curDIBSize As UInt32
            Public curDIBOffset As UInt32
        End Structure

        ''' <summary>
        ''' A 14-byte packed entry in an icon group resource. As with cursors, only the ID is read.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure ICONRESDIR
            Public Width As Byte
            Public Height As Byte
            Public ColorCount As Byte
            Public reserved As Byte
            Public Planes As UShort
            Public BitCount As UShort
            Public BytesInRes As UInt32
            Public IconCursorId As UShort
        End Structure

        ''' <summary>
        ''' The 16-byte icon directory entry whose size sets the spacing of the reserved directory
        ''' slots.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure ICONDIRENTRY
            Public nWidth As Byte
            Public nHeight As Byte
            Public nColorCount As Byte
            Public bReserved As Byte
            Public wReserved1 As UShort
            Public wReserved2 As UShort
            Public icoDIBSize As UInt32
            Public icoDIBOffset As UInt32
        End Structure

    End Class

    ''' <summary>
    ''' Finds the registry key path of the installed development tools by checking several versions
    ''' and editions. It caches the result for the life of the process.
    ''' </summary>
    Public Class EditionHelper

        Private Const InitialVersion As Integer = 12
        Private Const FinalVersion As Integer = 16
        Private Const Root As String = "SOFTWARE\Microsoft\VisualStudio\{0}.0"
        Private Const RootExpress As String = "SOFTWARE\Microsoft\VBExpress\{0}.0"
        Private Const Root64 As String = "SOFTWARE\Wow6432Node\Microsoft\VisualStudio\{0}.0"
        Private Const RootExpress64 As String = "SOFTWARE\Wow6432Node\Microsoft\VBExpress\{0}.0"
        ''' <summary>
        ''' Shared cache. Once set, every later call returns the same path without reading the
        ''' registry again.
        ''' </summary>
        Private Shared s_registryHive As String = Nothing

        Public Shared Function GetRegistryHive() As String
            ' Look in both HKLM and HKLM6432Node, starting with the InitialVersion,
            ' going to the FinalVersion, looking at all the editions listed above.
            ' If nothing is found, default to InitialVersion in the main hive.

            If s_registryHive Is Nothing Then
                ' Versions 12 to 16 are tried in ascending order, and the first version that
                ' yields any matching key wins.
                For version As Integer = InitialVersion To FinalVersion
                    s_registryHive = GetRegistryHiveByVersion(version)

                    If s_registryHive IsNot Nothing Then
                        Exit For
                    End If
                Next

                ' if we didn't find it in the previous loop then use the initial version.
                If s_registryHive Is Nothing Then
                    ' With nothing found, the version-12 main path is used even if that key does
                    ' not exist. The registry readers then fall into their Catch blocks.
                    s_registryHive = VSHive(Root, InitialVersion)
                End If
            End If

            Return s_registryHive
        End Function

        Private Shared Function GetRegistryHiveByVersion(version As Integer) As String
            ' Matching is against the directory of this running assembly, so the install that
            ' contains this tool is preferred.
            Dim currentDir As String = Directory.GetParent(Assembly.GetExecutingAssembly.Location).FullName

            Dim vsHive As String = EditionHelper.VSHive(Root, version)
            Dim installDir As String = Nothing
            Dim rootKey = GetVSRootKey(vsHive, installDir)

            ' Within one version, four paths are tried: main, express, then the two Wow6432Node
            ' variants. A path whose InstallDir contains this assembly's directory wins outright.
            If CurrentDirContainsInstallDir(currentDir, installDir) Then
                Return vsHive
            Else
                ' now look in the other hives.
                Dim vsHiveExpress As String = EditionHelper.VSHive(RootExpress, version)
                Dim installDirExpress As String = Nothing
                Dim rootKeyExpress = GetVSRootKey(vsHiveExpress, installDirExpress)

                If CurrentDirContainsInstallDir(currentDir, installDirExpress) Then
                    Return vsHiveExpress
                Else
                    ' now look in the 64bit hives.
                    Dim vsHive64 As String = EditionHelper.VSHive(Root64, version)
                    Dim installDir64 As String = Nothing
                    Dim rootKey64 = GetVSRootKey(vsHive64, installDir64)

                    If CurrentDirContainsInstallDir(currentDir, installDir64) Then
                        Return vsHive64
                    Else
                        ' now look in the 64bit Express hives.
                        Dim vsHive64Express As String = EditionHelper.VSHive(RootExpress64, version)
                        Dim installDir64Express As String = Nothing
                        Dim rootKey64Express = GetVSRootKey(vsHive64Express, installDir64Express)

                        ' If no install directory matches, the first of the four keys that merely
                        ' exists is returned, in the same order.
                        If CurrentDirContainsInstallDir(currentDir, installDir64Express) Then
                            Return vsHive64Express
                        End If

                        ' We should *always* find the right key value due to the above check.
                        ' But, just in case something changes with the layout of VS we'll keep these
                        ' checks here.
                        If rootKey IsNot Nothing Then
                            Return vsHive
                        End If
                        If rootKeyExpress IsNot Nothing Then
                            Return vsHiveExpress
                        End If
                        If rootKey64 IsNot Nothing Then
                            Return vsHive64
                        End If
                        If rootKey64Express IsNot Nothing Then
                            Return vsHive64Express
                        End If
                    End If
                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Compares case-insensitively by upper-casing both sides. It checks for the base folder
        ''' two levels above the install directory.
        ''' </summary>
        Private Shared Function CurrentDirContainsInstallDir(currentDir As String, installDir As String) As Boolean
            If String.IsNullOrEmpty(currentDir) OrElse String.IsNullOrEmpty(installDir) Then
                Return False
            End If

            currentDir = currentDir.ToUpper()
            installDir = installDir.ToUpper()

            ' Two GetDirectoryName steps turn "C:\A\B\C" into "C:\A". That matches a current
            ' directory such as "C:\A\X\BIN".
            Dim strippedInstallDir As String = Path.GetDirectoryName(installDir)

            ' It can be a file path, or just the directory path.  If it's a directory path, we want it to
            ' strip off the final directory to look for the base.  Since vsIDE or VCSExpress are the last
            ' directories in the path, stripping one more will get the base to look for.
            If Not String.IsNullOrEmpty(strippedInstallDir) Then
                strippedInstallDir = Path.GetDirectoryName(strippedInstallDir)
            End If

            ' Containment is a plain substring test, so "C:\A" also matches "C:\AB\...".
            Return Not [String].IsNullOrEmpty(strippedInstallDir) AndAlso currentDir.Contains(strippedInstallDir)
        End Function

        Private Shared Function VSHive(hiveFormat As String, version As Integer) As String
            Return String.Format(hiveFormat, version)
        End Function

        ''' <summary>
        ''' Returns the opened key, or Nothing if it is missing or unreadable. The cleaned
        ''' InstallDir comes back through the ByRef argument.
        ''' </summary>
        Private Shared Function GetVSRootKey(rootPath As String, ByRef fullInstallDir As String) As RegistryKey
            Dim result As RegistryKey = Nothing
            fullInstallDir = Nothing

            Try
                result = Registry.LocalMachine.OpenSubKey(rootPath, False)
                If result IsNot Nothing Then
                    fullInstallDir = TryCast(result.GetValue("InstallDir"), String)
                    If Not String.IsNullOrEmpty(fullInstallDir) Then
                        fullInstallDir = fullInstallDir.Replace("file:///", [String].Empty)
                        If fullInstallDir.EndsWithChar("\"c) Then
                            fullInstallDir = fullInstallDir.TrimEnd("\"c)
                        End If
                    End If
                End If
            Catch
                ' Intentionally blank
            End Try

            Return result
        End Function

    End Class

    ''' <summary>
    ''' Gathers a process's output stream into a string by chaining asynchronous reads through one
    ''' shared 1 KB buffer.
    ''' </summary>
    Public Class LogHelper

        Public ReadOnly Buffer As Byte() = New Byte(1023) {}
        Public Log As String = [String].Empty
        Public ReadOnly Encoding As Encoding
        Public ReadOnly Stream As Stream

        Public Sub New(e As Encoding, s As Stream)
            Encoding = e
            Stream = s
        End Sub

        ''' <summary>
        ''' Each completion decodes the bytes it received and starts the next read. The chain ends
        ''' when a read returns 0 bytes at end of stream.
        ''' </summary>
        Public Sub OnStandardOutputAvailable(result As IAsyncResult)
            Dim byteCount As Int32 = Stream.EndRead(result)
            If byteCount = 0 Then
                Return
            End If

            Log += Encoding.GetString(Buffer, 0, byteCount)
            ' Only one read is ever pending, so reusing the single buffer does not overlap with
            ' another read.
            Stream.BeginRead(Buffer, 0, Buffer.Length, AddressOf OnStandardOutputAvailable, Nothing)
        End Sub

    End Class

    ''' <summary>
    ''' Owns a loaded module handle for the length of a Using block and frees it on Dispose.
    ''' </summary>
    Public Class ModuleLoader

        Implements IDisposable

        Private _Handle As IntPtr
        Public ReadOnly Property Handle() As IntPtr
            Get
                Return _Handle
            End Get
        End Property

        Public Sub New(libraryName As String)
            _Handle = Win32API.LoadLibrary(libraryName)

            ' A zero handle means the load failed. The Win32 error code is thrown so the cause is
            ' kept.
            If Handle = IntPtr.Zero Then
                Throw New Win32Exception(Marshal.GetLastWin32Error())
            End If
        End Sub

        ''' <summary>
        ''' Dispose is private and is reached only through IDisposable, which is what a Using block
        ''' calls.
        ''' </summary>
        Private Sub Dispose() Implements IDisposable.Dispose
            Win32API.FreeLibrary(_Handle)
        End Sub

    End Class

    ''' <summary>
    ''' Deletes the given file when disposed, which ties the temporary DLL's lifetime to a Using
    ''' block.
    ''' </summary>
    Public Class FileDelete

        Implements IDisposable

        Private ReadOnly _fileName As String

        Public Sub New(fileName As String)
            _fileName = fileName
        End Sub

        Private Sub Dispose() Implements IDisposable.Dispose
            File.Delete(_fileName)
        End Sub

    End Class

    ''' <summary>
    ''' One enumerated resource: a module, a type, a name and a language. Its data pointer and size
    ''' are loaded lazily and stay valid only while the module is loaded.
    ''' </summary>
    Public Class ResItem

        Private _handle As IntPtr
        Private _size As UInt32
        Private _type As String
        Private _name As String

        Private _hModule As IntPtr
        Public ReadOnly Property hModule() As IntPtr
            Get
                Return _hModule
            End Get
        End Property

        Private _LangId As UShort
        Public ReadOnly Property LangId() As UShort
            Get
                Return _LangId
            End Get
        End Property

        Private _TypePtr As IntPtr
        Public ReadOnly Property TypePtr() As IntPtr
            Get
                Return _TypePtr
            End Get
        End Property

        Private _NamePtr As IntPtr
        Public ReadOnly Property NamePtr() As IntPtr
            Get
                Return _NamePtr
            End Get
        End Property

        Public Sub New(hModule As IntPtr, szType As IntPtr, szName As IntPtr, lang As UShort)
            _hModule = hModule
            _TypePtr = szType
            _NamePtr = szName
            _LangId = lang
            _handle = IntPtr.Zero
            _size = 0

            ' Values of 65535 or less are integer IDs carried in the pointer itself. Larger values
            ' point to ANSI strings, which are copied now and kept in the name and type fields.
            If CInt(NamePtr) > 65535 Then
                Name = Marshal.PtrToStringAnsi(NamePtr)
            Else
                Name = Nothing
            End If

            If CInt(TypePtr) > 65535 Then
                Type = Marshal.PtrToStringAnsi(TypePtr)
            Else
                Type = Nothing
            End If
        End Sub

        Public Property Type() As String
            Get
                If _type Is Nothing Then
                    ' An integer type ID becomes its decimal text, so custom type 256 gives "fmt256".
                    Return "fmt" & TypePtr.ToString()
                End If
                Return _type
            End Get
            Set(value As String)
                _type = value
            End Set
        End Property

        Public Property Name() As String
            Get
                ' An integer ID is returned as its decimal text. These strings form the resource
                ' keys in ConvertCustom and AddResource.
                If _name Is Nothing Then
                    Return NamePtr.ToString()
                End If

                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        ''' <summary>
        ''' The first access runs Load, and later accesses reuse the locked pointer.
        ''' </summary>
        Public ReadOnly Property Handle() As IntPtr
            Get
                If _handle = IntPtr.Zero Then
                    Load()
                End If

                Return _handle
            End Get
        End Property

        Public ReadOnly Property Size() As UInt32
            Get
                ' Zero is the "not loaded" marker, so a resource whose size really is zero runs
                ' Load again on each access.
                If _size = 0 Then
                    Load()
                End If
                Return _size
            End Get
        End Property

        ''' <summary>
        ''' Reads the first 32-bit value of the data. For a DIB this is the header size that
        ''' ConvertBitmap uses.
        ''' </summary>
        Public Function ReadInt() As Int32
            Return Marshal.ReadInt32(Handle)
        End Function

        ''' <summary>
        ''' Copies the whole resource into a managed array, and through Size and Handle it runs Load
        ''' if needed.
        ''' </summary>
        Public Function ReadAllBytes() As Byte()
            Dim data = New Byte(CInt(Size) - 1) {}
            Marshal.Copy(Handle, data, 0, CInt(Size))
            Return data
        End Function

        ''' <summary>
        ''' Loads a different resource by integer type and ID, in this item's language. This is how
        ''' a group reaches its individual icon or cursor images.
        ''' </summary>
        Public Function LoadSubResource(resType As RESTYPE, resName As UShort, ByRef resSize As UInt32) As IntPtr
            Dim resInfo As IntPtr = Win32API.FindResourceEx(hModule, New IntPtr(CInt(resType)), New IntPtr(CInt(resName)), LangId)
            Dim resHandle As IntPtr = Win32API.LoadResource(hModule, resInfo)
            resSize = Win32API.SizeofResource(hModule, resInfo)
            Return Win32API.LockResource(resHandle)
        End Function

        ''' <summary>
        ''' Fills _handle and _size by looking the resource up again with FindResourceEx, which
        ''' takes the type and name either as integer IDs or as string pointers.
        ''' </summary>
        Private Sub Load()

            Dim typeArg As IntPtr = TypePtr
            Dim nameArg As IntPtr = NamePtr

            Try
                ' String names are marshalled into fresh ANSI buffers that this method owns.
                If _type IsNot Nothing Then typeArg = Marshal.StringToHGlobalAnsi(_type)
                If _name IsNot Nothing Then nameArg = Marshal.StringToHGlobalAnsi(_name)

                Dim resInfo As IntPtr = Win32API.FindResourceEx(hModule, typeArg, nameArg, LangId)
                Dim resHandle As IntPtr = Win32API.LoadResource(hModule, resInfo)

                _size = Win32API.SizeofResource(hModule, resInfo)
                _handle = Win32API.LockResource(resHandle)
            Finally
                ' A pointer that differs from the original was allocated above and must be freed.
                ' Integer-ID pointers are left alone.
                If typeArg <> TypePtr Then
                    Marshal.FreeHGlobal(typeArg)
                End If

                If nameArg <> NamePtr Then
                    Marshal.FreeHGlobal(nameArg)
                End If
            End Try
        End Sub

    End Class

End Class
