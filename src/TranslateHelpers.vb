' Shared translator state and helpers, set up once by the module's shared constructor. It hooks
' assembly resolution, fills the reserved-word sets, applies target framework 45, resets the
' tables, collects the event dispatchers and loads the API declare mappings from an embedded
' resource. Unresolved assemblies go through a fixed chain of lookups: a rooted file path, the
' type library index, the folders of GlobalAssemblyUnderExamination, the known paths, and finally
' a recursive search of the type library cache. Image bytes are routed to a cursor, icon or image
' decoder by detected format and rewritten for Image or Icon targets. Paths come from the
' configuration file or from a direct call to ApplyApplicationSettings.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml
Imports Microsoft.Win32
Imports VBLibrary

Partial Public Module TranslateHelpers

    Public ReadOnly DataEnvironmentDesignTimeName As String = "DesignTimeInstance"
    ''' <summary>
    ''' DataEnvironmentSuffix and GlobalObjectSuffix currently hold the same text, so changing one
    ''' does not change the other.
    ''' </summary>
    Public ReadOnly DataEnvironmentSuffix As String = "_DefInstance"
    Public ReadOnly GlobalObjectSuffix As String = "_DefInstance"

    Public ReadOnly AddLibraryPathPragmas As New List(Of VBPragma)

    Public ReadOnly AliasedTypeLibs As New StringDictionary(Of Assembly)

    ''' <summary>
    ''' Contém a lista dos despachantes utilizados por esse projeto.
    ''' Se o projeto utilizar eventos, mas o atributo Custom do evento
    ''' não estiver informando o despachante utilizado, então deve-se
    ''' consultar essa lista para incluir o import apropriado.
    ''' </summary>
    Public ReadOnly EventDispatchers As New List(Of Type)

    Public ReadOnly ImportTypeLibPragmas As New StringDictionary(Of VBPragma)

    ' A partir das informações da seção [Typelib] do arquivo project.vbp,
    ' produz uma lista no formato "referencia vb" -> GUID::versão,
    ' convertendo para o Assembly desejado.
    ' Exemplo de entrada: "Typelib=""{95F270C9-6B63-48FC-A670-5733448EFCA1}#6.1#0"",VBMigrationTool.exe,ImportedTypeLib"
    ' Isso produz na saída: 95F270C9-6B63-48FC-A670-5733448EFCA1::6.1
    '     => Chave do dicionário.
    ' Exemplo de entrada: ImportedTypeLib"
    ' Isso produz na saída: ImportedTypeLib
    '     => Valor associado à chave, que corresponde ao "nome da referência VB"
    '        utilizado quando o atributo "Ambiguous" de um tipo é verdadeiro.
    ' 
    ' Obs: o conceito de TypeLib.Name não é usado porque é bem relaxado e pode
    ' não coincidir com o Name do Assembly interop. Exemplo:
    ' - Microsoft.Office.Interop.Access.Dao40
    ' - Microsoft.Office.Interop.Outlook
    ' O identificador do elemento executável "Access.Dao40" é resolvido para
    ' "Microsoft.Office.Interop.Access".
    '
    Public ReadOnly ReferencedCOMTypeLibs As New StringDictionary(Of AssemblyName)

    ''' <summary>
    ''' Maps a type to another type.
    ''' </summary>
    Public ReadOnly VB6ControlSupportTypes As New Dictionary(Of Type, Type)

    Public ReadOnly VB6MappedTypes As New StringDictionary(Of String)

    Friend GlobalAssemblyUnderExamination As Assembly
    ''' <summary>
    ''' Starts at 45, and the shared constructor applies 45 again through SetTargetFramework.
    ''' </summary>
    Friend GlobalTargetFramework As Integer = 45

    Private ReadOnly _alternateTypeLibraryNames As New StringDictionary(Of String)
    Private ReadOnly _apiDeclareMappings As New XmlDocument()

    Private ReadOnly _dllSearchPaths As New StringDictionary(Of Boolean)
    Private ReadOnly _parsedAssemblies As New HashSet(Of Assembly)

    ''' <summary>
    ''' Expressão regular que nos auxilia a localizar o início de caminhos relativos
    ''' dentro de um string.
    ''' </summary>
    Private ReadOnly _re_GetRelativePath As New Regex("(^|\\)\.\.?\\")

    ''' <summary>
    ''' Both sets are filled in the shared constructor with the default string comparer, which is
    ''' case-sensitive, so "Dim" matches but "dim" does not.
    ''' </summary>
    Private ReadOnly _reservedKeywords As HashSet(Of String)
    Private ReadOnly _reservedTypeNames As HashSet(Of String)

    Private _frameworkSdkPath As String

    Private _dontRecurse As Boolean

    Private _replaceOptions As RegexOptions
    Private _replacePattern As String
    Private _searchPattern As String

    Private _visualStudioPath As String

    ''' <summary>
    ''' Frees the native icon handle that Bitmap.GetHicon allocates in GetIconBytes.
    ''' </summary>
    Private Declare Function DestroyIcon Lib "user32.dll" (hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' As a module constructor this runs once, before the first use of any member. The resolve
    ''' handler is attached first, so assembly loads started by the later steps can already use it.
    ''' </summary>
    Sub New()
        ' Monitora a tentativa de resolução de Assemblies quando ocorrer a execução
        ' das instruções dentro do método Main().
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AppDomain_AssemblyResolve

        _reservedKeywords = New HashSet(Of String) From {
            "AddHandler", "Alias", "AndAlso", "Case", "Catch", "CChar", "Class", "Continue", "CSByte", "CShort",
            "CType", "CUInt", "CULng", "CUShort", "Custom", "Default", "Delegate", "DirectCast", "Do", "Each",
            "End", "Error", "Exit", "Finalize", "Finally", "Friend", "For", "Get", "GetHashCode", "GetType",
            "Global", "Handles", "Implements", "Imports", "Inherits", "Interface", "IsFalse", "IsNot", "IsTrue", "Lib",
            "Loop", "Module", "MustInherit", "MustOverride", "My", "MyBase", "MyClass", "Namespace", "Narrowing", "Next",
            "NotInheritable", "NotOverridable", "Of", "Operator", "OrElse", "Overloads", "Overridable", "Overrides", "Partial", "Private",
            "Property", "Protected", "Public", "ReadOnly", "Region", "RemoveHandler", "Select", "Set", "Shadows", "Shared",
            "Static", "Step", "Structure", "Try", "TryCast", "Until", "Using", "When", "While", "Widening",
            "WriteOnly", "And", "Or", "Xor", "Not", "Mod", "Like", "Is", "TypeOf", "AddressOf",
            "Dim", "GoTo", "GoSub", "Let", "New", "ReDim", "Wend", "SByte", "Char", "Short",
            "UShort", "UInteger", "ULong", "Decimal", "Variant", "CStr", "CLng", "CInt", "CDate", "CSng",
            "CDbl", "CBool", "CByte", "CDec"}

        _reservedTypeNames = New HashSet(Of String) From {
            "Byte", "SByte", "Char", "Short", "UShort", "Integer", "UInteger", "Long", "ULong", "Single",
            "Double", "Decimal", "Date", "String", "Object"}

        ' Construtor estático forçado para inicializar as propriedades com valores padrão.
        SetTargetFramework(45)
        ' The list created at the EventDispatchers declaration is replaced here, which a ReadOnly
        ' field allows only inside the constructor.
        ResetTables(True)
        EventDispatchers = GetEventDispatchers(ExternalObjectsHelpers.LibraryAssembly)
        ' LoadXml throws if the resource text is not well-formed XML. Because this is a type
        ' initializer, that exception would make every later use of the module fail.
        _apiDeclareMappings.LoadXml(ResourceUtils.GetManifestResourceFile("APIDeclareMappings.xml"))
        ExtenderManager.Initialize()

        ' Aumenta o cache de expressões regulares, pois o mesmo se baseia
        ' na quantidade de uso, e não no tempo, conforme é feito por
        ' ResourceUtils.GetEmbeddedResourceText().
        Regex.CacheSize = 25
    End Sub

    ''' <summary>
    ''' Names of framework assemblies, library assemblies and Alsing.SyntaxBox are declined by
    ''' returning Nothing, which leaves the runtime's normal failure in place. Every other name goes
    ''' through the core lookup, and the outcome is traced whether or not it was found.
    ''' </summary>
    Private Function AppDomain_AssemblyResolve(sender As Object, e As ResolveEventArgs) As Assembly
        Dim name As String = e.Name

        If ParseHelpers.IsFrameworkName(name, False) OrElse
            ParseHelpers.IsLibraryName(name) OrElse
            name.StartsWith("Alsing.SyntaxBox", StringComparison.Ordinal) Then
            Return Nothing
        End If

        Dim result As Assembly = AppDomain_AssemblyResolveCore(e)
        If result IsNot Nothing Then
            DebugHelpers.Trace("  AssemblyResolve: {0} ==> {1}", name, result.Location)
            Return result
        Else
            DebugHelpers.Trace("  AssemblyResolve: {0} ==> (não encontrado)", name)
            Return result
        End If
    End Function

    ''' <summary>
    ''' Tries each source in turn and returns the first assembly found. Only the last step, the
    ''' recursive search of TypeLibIndex.CachePath, logs a failure.
    ''' </summary>
    Private Function AppDomain_AssemblyResolveCore(e As ResolveEventArgs) As Assembly
        ' Collapses doubled backslashes, so that "C:\\bin\\x.dll" becomes "C:\bin\x.dll" and the
        ' rooted-path test below works.
        Dim fileName As String = e.Name.Replace("\\", "\")
        If Path.IsPathRooted(fileName) Then
            ' Essa chamada pode ser por um assembly alvo, carregado pelo caminho completo.

            If File.Exists(fileName) Then
                ' Retorna "bytes" para que não exista duas cópias do mesmo Assembly.
                Dim result As Assembly = AssemblyLoader.LoadAsBytes(fileName)
                If result IsNot Nothing Then
                    Return result
                End If
            End If
        End If

        Dim asmName As New AssemblyName(e.Name)

        ' Tenta resolver os nomes de Assemblies (interop) localizados em
        ' %ProjectFolder%\bin.
        Dim typelib As TypeLibInfo = TypeLibIndex.SearchByName(asmName.Name)
        ' If the short name is not found, the full display name is used as a second index key.
        If typelib Is Nothing Then
            typelib = TypeLibIndex.SearchByName(e.Name)
        End If

        If typelib IsNot Nothing AndAlso Not String.IsNullOrEmpty(typelib.InteropFileName) Then
            Dim result As Assembly = AssemblyLoader.LoadFile(typelib.GetInteropFileName(), False, True)
            If result IsNot Nothing Then
                ' The interop is accepted only when its full name (version, culture and key token)
                ' equals the requested one. Otherwise the search continues.
                If result.GetName.FullName = e.Name Then
                    Return result
                End If
            End If
        End If

        ' Tenta resolver localizando o interop de equivalência usando como base a
        ' localização do "GlobalAssemblyUnderExamination".
        Dim location As String = "<none>"
        If GlobalAssemblyUnderExamination IsNot Nothing Then
            typelib = TypeLibIndex.SearchByName(GlobalAssemblyUnderExamination.GetName.Name)
            If typelib IsNot Nothing Then
                ' The folder of the examined assembly's own type library is searched first, then
                ' the directory the assembly was loaded from.
                Dim result As Assembly = FindAssembly(e.Name, typelib.GetFolderName(), False, False, Nothing)
                If result IsNot Nothing Then
                    Return result
                End If
            End If

            Dim result2 As Assembly = FindAssembly(e.Name, Path.GetDirectoryName(GlobalAssemblyUnderExamination.Location), False, False, Nothing)
            If result2 IsNot Nothing Then
                Return result2
            End If

            location = GlobalAssemblyUnderExamination.Location
        End If

        ' Tenta determinar entre os caminhos conhecidos.
        Dim result3 As Assembly = FindAssemblyInKnownPaths(e.Name, True)
        If result3 IsNot Nothing Then
            Return result3
        End If

        ' Buscas recursivamente o assembly (este é impreciso em algumas instânciações).
        Dim result4 As Assembly = FindAssembly(e.Name, TypeLibIndex.CachePath, True, False, Nothing)
        If result4 Is Nothing Then
            DebugHelpers.Trace(2, "Não foi possível resolver o assembly '{0}' ao examinar '{1}'", e.Name, location)
        End If
        Return result4
    End Function

    ''' <summary>
    ''' Updates the caller's variable through ByRef and also returns it. A second call changes
    ''' nothing, so "x" becomes "x.Value" and stays "x.Value". A Nothing argument throws on
    ''' EndsWith.
    ''' </summary>
    Public Function AppendValueSuffix(ByRef text As String) As String
        If Not text.EndsWith(".Value", StringComparison.Ordinal) Then
            text = text & ".Value"
        End If
        Return text
    End Function

    ''' <summary>
    ''' Returns False only when the config file is missing or cannot be loaded. It returns True even
    ''' if no setting was found, and then the missing values are passed on as Nothing.
    ''' </summary>
    Public Function ApplyApplicationSettings() As Boolean
        Dim doc As New XmlDocument()
        ' With no resolver, loading the document does not fetch external resources such as DTDs.
        doc.XmlResolver = Nothing
        Try
            Dim configFile As String = GetConfigFileName()
            If Not File.Exists(configFile) Then
                Return False
            End If
            doc.Load(configFile)
        Catch ex As Exception
            Return False
        End Try

        Dim names As String() = {"VisualStudioPath", "FrameworkSdkPath", "ProxyInfo", "TlbCachePath"}
        Dim values(names.Length - 1) As String
        For index As Integer = 0 To names.Length - 1
            ' names(index) is supplied for §0. For example, index 0 selects
            ' setting[@name='VisualStudioPath']/value.
            Dim xpath As String = OutputCode.FormatCode("//configuration/applicationSettings/VBMigrationTool.My.MySettings/setting[@name='§0']/value", names(index))
            Dim element As XmlElement = CType(doc.SelectSingleNode(xpath), XmlElement)
            If element IsNot Nothing Then
                values(index) = element.InnerText
            End If
        Next
        ' Positions 0, 1 and 3 of the names array supply the Visual Studio path, the SDK path and
        ' the typelib cache path.
        ApplyApplicationSettings(values(0), values(1), values(3))
        Return True
    End Function

    ''' <summary>
    ''' Every value is applied as given, including Nothing, and overwrites the earlier paths.
    ''' </summary>
    Public Sub ApplyApplicationSettings(visualStudioPath As String, frameworkSdkPath As String, tlbCachePath As String)
        _visualStudioPath = visualStudioPath
        _frameworkSdkPath = frameworkSdkPath
        TypeLibIndex.SetTlbCachePath(tlbCachePath)
    End Sub

    ''' <summary>
    ''' The requested framework number is first passed through DebugHelpers.TargetFramework, and its
    ''' result is what gets applied.
    ''' </summary>
    Public Sub ApplyUserSettings(target As Integer)
        target = DebugHelpers.TargetFramework(target)
        SetTargetFramework(target)
    End Sub

    ''' <summary>
    ''' InstallDir and exeFile are joined without a separator, so one of them must supply the
    ''' backslash, as in "C:\IDE\" &amp; "devenv.exe". A missing value defaults to "", which fails
    ''' Directory.Exists. Any exception also gives Nothing.
    ''' </summary>
    Private Function CheckRegistryInstallDir(subkeyName As String, exeFile As String) As String
        Try
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(subkeyName)
            If key IsNot Nothing Then
                Dim installDir As String = key.GetValue("InstallDir", String.Empty).ToString()
                key.Close()
                If Directory.Exists(installDir) AndAlso File.Exists(installDir & exeFile) Then
                    Return installDir & exeFile
                End If
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws the cursor onto a white bitmap of the same size. The result is returned as icon bytes
    ''' or as BMP bytes. Input shorter than 3 bytes, or any decoding failure, returns False and
    ''' leaves bytes unchanged.
    ''' </summary>
    Private Function ConvertFromCursor(inStream As Stream, ByRef bytes As Byte(), convertToIcon As Boolean) As Boolean
        If bytes Is Nothing OrElse bytes.Length < 3 Then
            Return False
        End If
        Try
            ' All three decoders share one stream in ConvertImageBytes, and a failed attempt may
            ' have moved its position, so each one rewinds first.
            inStream.Position = 0
            Using cur As New Cursor(inStream)
                Using bmp As New Bitmap(cur.Size.Width, cur.Size.Height)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        ' Transparent parts of the cursor come out white, because the bitmap is
                        ' cleared before drawing.
                        g.Clear(Color.White)
                        Dim rect As New Rectangle(0, 0, cur.Size.Width, cur.Size.Height)
                        cur.Draw(g, rect)
                        Dim ms As New MemoryStream()
                        bmp.Save(ms, ImageFormat.Bmp)
                        bytes = If(convertToIcon, GetIconBytes(bmp), ms.ToArray())
                    End Using
                End Using
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The bitmap saved as an icon. The Icon does not own the HICON that GetHicon creates, so it
    ''' is destroyed here.
    ''' </summary>
    Private Function GetIconBytes(bmp As Bitmap) As Byte()
        ' GetHicon creates a native handle that the Icon built from it does not release.
        Dim hIcon As IntPtr = bmp.GetHicon()
        Try
            Using ico As Icon = Icon.FromHandle(hIcon), ms As New MemoryStream()
                ico.Save(ms)
                Return ms.ToArray()
            End Using
        Finally
            ' In Finally, so the handle is freed even when saving throws.
            DestroyIcon(hIcon)
        End Try
    End Function

    ''' <summary>
    ''' Asks for the 256×256 image of the icon. With convertToIcon True, bytes are kept as they are,
    ''' since they already hold an icon. Otherwise they become PNG, or BMP when SaveIconsAsBitmap is
    ''' on, but only when ConvertIconsToImages is enabled. A decoding error returns False.
    ''' </summary>
    Private Function ConvertFromIcon(inStream As Stream, ByRef bytes As Byte(), convertToIcon As Boolean) As Boolean
        If bytes Is Nothing OrElse bytes.Length < 3 Then
            Return False
        End If
        Try
            inStream.Position = 0
            Using ico As New Icon(inStream, 256, 256)
                If Not convertToIcon AndAlso DebugHelpers.ConvertIconsToImages() Then
                    Using bmp As Bitmap = ico.ToBitmap()
                        Dim ms As New MemoryStream()
                        If Not DebugHelpers.SaveIconsAsBitmap() Then
                            bmp.Save(ms, ImageFormat.Png)
                        Else
                            bmp.Save(ms, ImageFormat.Bmp)
                        End If
                        bytes = ms.ToArray()
                    End Using
                End If
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Without convertToIcon this only checks that the bytes decode, and keeps them unchanged. With
    ''' convertToIcon, a decoded image that is not a Bitmap returns False, so the caller can try the
    ''' next decoder.
    ''' </summary>
    Private Function ConvertFromImage(inStream As Stream, ByRef bytes As Byte(), convertToIcon As Boolean) As Boolean
        If bytes Is Nothing OrElse bytes.Length < 3 Then
            Return False
        End If
        Try
            inStream.Position = 0
            Using img As Image = Image.FromStream(inStream)
                If convertToIcon Then
                    Dim bmp As Bitmap = TryCast(img, Bitmap)
                    If bmp Is Nothing Then
                        Return False
                    End If
                    bytes = GetIconBytes(bmp)
                End If
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each decoder receives bytes by reference, so a successful one replaces the local array
    ''' before it is returned. Nothing is returned when every attempt for an Image or Icon target
    ''' fails. Any other target type gets the input back untouched.
    ''' </summary>
    Public Function ConvertImageBytes(bytes As Byte(), ty As Type) As Byte()
        ' The same stream is handed to every decoder. Each one rewinds it itself.
        Dim inputStream As New MemoryStream(bytes)
        Dim format As ImgFormat = Functions.GetImageFormat(bytes)
        If Types.Image.IsAssignableFrom(ty) Then
            Select Case format
                Case ImgFormat.Image
                    If ConvertFromImage(inputStream, bytes, False) Then
                        Return bytes
                    End If
                Case ImgFormat.Icon
                    If ConvertFromIcon(inputStream, bytes, False) Then
                        Return bytes
                    End If
                Case ImgFormat.Cursor
                    If ConvertFromCursor(inputStream, bytes, False) Then
                        Return bytes
                    End If
                ' When the format is unknown, Image targets try the image decoder first, while
                ' Icon targets below try the icon decoder first.
                Case Else
                    If ConvertFromImage(inputStream, bytes, False) Then
                        Return bytes
                    End If
                    If ConvertFromIcon(inputStream, bytes, False) Then
                        Return bytes
                    End If
                    If ConvertFromCursor(inputStream, bytes, False) Then
                        Return bytes
                    End If
            End Select
        ElseIf ty Is Types.Icon Then
            Select Case format
                Case ImgFormat.Image
                    If ConvertFromImage(inputStream, bytes, True) Then
                        Return bytes
                    End If
                Case ImgFormat.Icon
                    If ConvertFromIcon(inputStream, bytes, True) Then
                        Return bytes
                    End If
                Case ImgFormat.Cursor
                    If ConvertFromCursor(inputStream, bytes, True) Then
                        Return bytes
                    End If
                Case Else
                    If ConvertFromIcon(inputStream, bytes, True) Then
                        Return bytes
                    End If
                    If ConvertFromImage(inputStream, bytes, True) Then
                        Return bytes
                    End If
                    If ConvertFromCursor(inputStream, bytes, True) Then
                        Return bytes
                    End If
            End Select
        Else
            Return bytes
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A keyword marked with §, such as "-§", is reduced to its first character "-". The listed
    ''' keywords get fixed casing with inner capitals. Anything else is proper-cased with all §
    ''' marks removed.
    ''' </summary>
    Public Function ConvertKeyword(keyword As String) As String
        Select Case keyword
            Case "-§", "+§"
                Return keyword.Substring(0, 1)
            Case "elseif"
                Return "ElseIf"
            Case "redim"
                Return "ReDim"
            Case "redim preserve"
                Return "ReDim Preserve"
            Case "goto"
                Return "GoTo"
            Case "andalso"
                Return "AndAlso"
            Case "orelse"
                Return "OrElse"
            Case "lset"
                Return "LSet"
            Case "rset"
                Return "RSet"
            Case "#if"
                Return "#If"
            Case "#elseif"
                Return "#ElseIf"
            Case Else
                Return Functions.ProperCase(keyword).Replace("§", String.Empty)
        End Select
    End Function

    ''' <summary>
    ''' Returns the input unchanged when it cannot be resolved to a .NET type. Otherwise it returns
    ''' the type's full name after DropLibraryNamespace.
    ''' </summary>
    Public Function ConvertTypeNameToNetTypeName(typeName As String) As String
        Dim netType As Type = Functions.ConvertTypeNameToNetType(typeName, Nothing, False)
        If netType IsNot Nothing Then
            typeName = DropLibraryNamespace(netType.FullName)
        End If
        Return typeName
    End Function

End Module
