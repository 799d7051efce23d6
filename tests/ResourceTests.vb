Imports System.Drawing
Imports System.Globalization
Imports System.Resources
Imports System.Threading

' A .res file is read through the kernel32 resource API (the stand-in in stubs/win32/kernel32.c),
' after the link.exe and cvtres.exe stand-ins in bin/ have turned it into the file it loads.
Public Class ResourceTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "ResourceTests" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _res As String = Path.Combine(_dir, "test.res")

    Public Sub New()
        Directory.CreateDirectory(_dir)
        WriteTestRes(_res)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Writes a .res with strings 101 and 102 in English and German, bitmap 101 (2x2, red on the
    ''' top left), icon group 101 with icon 1 (16x16), a named bitmap LOGO, custom "CUSTOM" 101 and
    ''' custom type 256 id 1, in no particular order.
    ''' </summary>
    Friend Shared Sub WriteTestRes(fileName As String)
        Dim dib = DibHeader(2, 2, 24).Concat({0, 0, 255, 255, 255, 255, 0, 0, 0, 0, 255, 255, 255, 255, 255, 0}).ToArray()
        Dim icon = DibHeader(16, 32, 32).Concat(Enumerable.Repeat(CByte(128), 16 * 16 * 4 + 16 * 4)).ToArray()
        Dim group = New Byte() {0, 0, 1, 0, 1, 0, 16, 16, 0, 0, 1, 0, 32, 0}.Concat(BitConverter.GetBytes(icon.Length)).Concat({CByte(1), CByte(0)}).ToArray()
        Using w As New BinaryWriter(File.Create(fileName))
            AddEntry(w, 0, 0, 0, {})
            AddEntry(w, 256, 1, 1033, {1, 2, 3})
            AddEntry(w, 6, 7, 1033, StringBlock(5, "Hello", "World"))
            AddEntry(w, 14, 101, 1033, group)
            AddEntry(w, 2, 101, 1033, dib)
            AddEntry(w, "CUSTOM", 101, 1033, {4, 5})
            AddEntry(w, 6, 7, 1031, StringBlock(5, "Hallo", "Welt"))
            AddEntry(w, 3, 1, 1033, icon)
            AddEntry(w, 2, "LOGO", 1033, dib)
        End Using
    End Sub

    Private Shared Function DibHeader(width As Integer, height As Integer, bitCount As Short) As Byte()
        Return BitConverter.GetBytes(40).Concat(BitConverter.GetBytes(width)).Concat(BitConverter.GetBytes(height)).
            Concat({CByte(1), CByte(0)}).Concat(BitConverter.GetBytes(bitCount)).Concat(New Byte(23) {}).ToArray()
    End Function

    ' A string block holds 16 slots, each a character count followed by UTF-16 text.
    Private Shared Function StringBlock(firstSlot As Integer, ParamArray texts As String()) As Byte()
        Dim slots = Enumerable.Repeat("", 16).ToArray()
        texts.CopyTo(slots, firstSlot)
        Return slots.SelectMany(Function(s) BitConverter.GetBytes(CShort(s.Length)).Concat(System.Text.Encoding.Unicode.GetBytes(s))).ToArray()
    End Function

    ' Entry: DataSize, HeaderSize, TYPE, NAME (each &HFFFF + id or UTF-16 text + NUL), padding,
    ' DataVersion, MemoryFlags, LanguageId, Version, Characteristics, then the data padded to a DWORD.
    Private Shared Sub AddEntry(w As BinaryWriter, type As Object, name As Object, lang As Short, data As Byte())
        Dim keys = {type, name}.SelectMany(Function(k) If(TypeOf k Is String, System.Text.Encoding.Unicode.GetBytes(CStr(k) & vbNullChar), {CByte(255), CByte(255)}.Concat(BitConverter.GetBytes(CShort(k))))).ToList()
        keys.AddRange(New Byte((4 - keys.Count Mod 4) Mod 4 - 1) {})
        w.Write(data.Length)
        w.Write(8 + keys.Count + 16)
        w.Write(keys.ToArray())
        w.Write(0) : w.Write(0S) : w.Write(lang) : w.Write(0) : w.Write(0)
        w.Write(data)
        w.Write(New Byte((4 - data.Length Mod 4) Mod 4 - 1) {})
    End Sub

    <Fact>
    Public Sub ConvertNamesEntriesByKindAndWritesOneResxPerLanguage()
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        Assert.True(ResToResX.Convert(_res, Path.Combine(_dir, "out.resx")))
        Dim read = Function(f As String)
                       Using reader As New ResXResourceReader(Path.Combine(_dir, f))
                           Return reader.Cast(Of DictionaryEntry).ToDictionary(Function(e) CStr(e.Key), Function(e) e.Value)
                       End Using
                   End Function
        Dim main = read("out.resx")
        Assert.Equal({"CUSTOM_101", "bmpLOGO", "bmp101", "str101", "str102", "ico101", "fmt256_1"}, main.Keys)
        Assert.Equal({"Hello", "World"}, {main("str101"), main("str102")})
        Assert.Equal(Color.FromArgb(255, 0, 0), DirectCast(main("bmp101"), Bitmap).GetPixel(0, 0))
        Assert.Equal(New Size(16, 16), DirectCast(main("ico101"), Icon).Size)
        Assert.Equal(New Byte() {4, 5}, main("CUSTOM_101"))
        Assert.Equal({"str101", "str102"}, read("out.de-DE.resx").Keys)
        Assert.Equal("Hallo", read("out.de-DE.resx")("str101"))
    End Sub
End Class
