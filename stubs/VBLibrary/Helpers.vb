' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' Helper modules and classes the engine calls at conversion time.
Option Strict On

Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

Namespace VBLibrary

    ''' <summary>
    ''' Loads assemblies, first returning one that is already loaded from the same file or with the
    ''' same name, so a type never exists twice.
    ''' </summary>
    Public NotInheritable Class AssemblyLoader
        ' Assemblies loaded from bytes have no Location; this keeps their source file.
        Private Shared ReadOnly _byteLoaded As New Dictionary(Of String, Assembly)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        Private Shared Function FindLoaded(path As String) As Assembly
            Dim fullPath As String = System.IO.Path.GetFullPath(path)
            Dim asm As Assembly = Nothing
            SyncLock _byteLoaded
                If _byteLoaded.TryGetValue(fullPath, asm) Then Return asm
            End SyncLock
            Dim name As String = Nothing
            Try
                name = AssemblyName.GetAssemblyName(fullPath).FullName
            Catch ex As Exception
            End Try
            For Each loaded As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If loaded.IsDynamic Then Continue For
                If String.Equals(loaded.Location, fullPath, StringComparison.OrdinalIgnoreCase) OrElse
                   (name IsNot Nothing AndAlso loaded.FullName = name) Then Return loaded
            Next
            Return Nothing
        End Function

        Private Shared Function FindLoadedByName(name As AssemblyName) As Assembly
            For Each loaded As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If loaded.FullName = name.FullName OrElse
                   (name.Version Is Nothing AndAlso String.Equals(loaded.GetName().Name, name.Name, StringComparison.OrdinalIgnoreCase)) Then Return loaded
            Next
            Return Nothing
        End Function

        ''' <summary>Loads by display name, or by file when the name is an existing file path.</summary>
        Public Shared Function Load(name As String, Optional throwOnError As Boolean = False) As Assembly
            If File.Exists(name) Then Return LoadFile(name, throwOnError, False)
            Try
                Return Load(New AssemblyName(name), throwOnError)
            Catch ex As Exception When Not throwOnError
                Return Nothing
            End Try
        End Function

        Public Shared Function Load(name As AssemblyName, throwOnError As Boolean) As Assembly
            Try
                Return If(FindLoadedByName(name), Assembly.Load(name))
            Catch ex As Exception When Not throwOnError
                Return Nothing
            End Try
        End Function

        ''' <summary>Loads a file; with asBytes the file is read into memory and stays unlocked.</summary>
        Public Shared Function LoadFile(path As String, throwOnError As Boolean, asBytes As Boolean) As Assembly
            Try
                Dim asm As Assembly = FindLoaded(path)
                If asm IsNot Nothing Then Return asm
                If asBytes Then Return LoadAsBytes(path)
                Return Assembly.LoadFile(System.IO.Path.GetFullPath(path))
            Catch ex As Exception When Not throwOnError
                Return Nothing
            End Try
        End Function

        Public Shared Function LoadFrom(path As String, throwOnError As Boolean) As Assembly
            Try
                Return If(FindLoaded(path), Assembly.LoadFrom(path))
            Catch ex As Exception When Not throwOnError
                Return Nothing
            End Try
        End Function

        Public Shared Function LoadAsBytes(path As String) As Assembly
            Dim fullPath As String = System.IO.Path.GetFullPath(path)
            Dim asm As Assembly = FindLoaded(fullPath)
            If asm IsNot Nothing Then Return asm
            asm = Assembly.Load(File.ReadAllBytes(fullPath))
            SyncLock _byteLoaded
                _byteLoaded(fullPath) = asm
            End SyncLock
            Return asm
        End Function

        ''' <summary>The file an assembly came from, also for one loaded from bytes.</summary>
        Public Shared Function GetLocation(asm As Assembly) As String
            If Not String.IsNullOrEmpty(asm.Location) Then Return asm.Location
            SyncLock _byteLoaded
                For Each pair As KeyValuePair(Of String, Assembly) In _byteLoaded
                    If pair.Value Is asm Then Return pair.Key
                Next
            End SyncLock
            Return asm.Location
        End Function

        Public Shared Function IsValidAssembly(path As String) As Boolean
            Try
                AssemblyName.GetAssemblyName(path)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Tuning switches of the engine. None is set here, so each returns its plain default.
    ''' </summary>
    Public Module DebugHelpers
        Public ReadOnly Property DeveloperMode As Boolean = False
        Public ReadOnly Property SplashScreen As Boolean = False
        Public ReadOnly Property DisableIsNot As Boolean = False
        ''' <summary>Regex of the DLL names loaded at startup; Nothing loads every DLL.</summary>
        Public ReadOnly Property LoadFilesOnStartup As String = Nothing
        ''' <summary>Matches no pragma name.</summary>
        Public ReadOnly Property DisabledPragmasRegex As New Regex("(?!)")

        Public Function ShowTimeInLog() As Boolean
            Return False
        End Function

        Public Function ConvertIconsToImages() As Boolean
            Return False
        End Function

        Public Function SaveIconsAsBitmap() As Boolean
            Return False
        End Function

        Public Function ButtonImageSize() As Integer
            Return 0
        End Function

        Public Function AutoCollectLevel() As Integer
            Return 0
        End Function

        Public Function TargetFramework(target As Integer) As Integer
            Return target
        End Function

        Public Function ReadFixValue(Of T)(name As String, defaultValue As T) As T
            Return defaultValue
        End Function

        Public Function TextFileEncoding(defaultValue As Encoding) As Encoding
            Return defaultValue
        End Function

        Public Function ProjectFileEncoding(defaultValue As Encoding) As Encoding
            Return defaultValue
        End Function

        Public Function ResFileEncoding(defaultValue As Encoding) As Encoding
            Return defaultValue
        End Function

        Public Function FrxFileEncoding(defaultValue As Encoding) As Encoding
            Return defaultValue
        End Function

        ''' <summary>Collection is left to the runtime.</summary>
        Public Sub GCCollect(level As Integer)
        End Sub

        Public Sub Trace(level As Integer, message As String, ParamArray args As Object())
            Trace(message, args)
        End Sub

        ''' <summary>Writes to System.Diagnostics.Trace; never throws, as it is called in Catch blocks.</summary>
        Public Sub Trace(message As String, ParamArray args As Object())
            Try
                If args IsNot Nothing AndAlso args.Length > 0 Then message = String.Format(message, args)
            Catch ex As FormatException
            End Try
            System.Diagnostics.Trace.WriteLine(message)
        End Sub
    End Module

    Public Module VB6SpecialMethods
        ''' <summary>Debug breakpoints of the engine; never break, no debugger is expected.</summary>
        Public Function ConditionalBreak(level As Integer) As Boolean
            Return False
        End Function
    End Module

    Public Module VB6Utils
        ''' <summary>ProgID (lower case) to the library type that carries it.</summary>
        Public ReadOnly TypesWithProgID As Dictionary(Of String, Type) = FindProgIDs()

        Private Function FindProgIDs() As Dictionary(Of String, Type)
            Dim result As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
            For Each ty As Type In GetType(VB6Utils).Assembly.GetTypes()
                Dim attr = CType(Attribute.GetCustomAttribute(ty, GetType(Runtime.InteropServices.ProgIdAttribute)), Runtime.InteropServices.ProgIdAttribute)
                If attr IsNot Nothing Then result(attr.Value.ToLowerInvariant()) = ty
            Next
            Return result
        End Function

        ''' <summary>
        ''' One "name=value;" piece of a control's Tag text ("\" and ";" in the value escaped with
        ''' "\"), or "" when the value is the default.
        ''' </summary>
        Public Function GetTagPropertyText(name As String, value As String, defaultValue As String) As String
            If value = defaultValue Then Return ""
            Return name & "=" & value.Replace("\", "\\").Replace(";", "\;") & ";"
        End Function

        ''' <summary>Scale units per pixel of a VB6 ScaleMode, at a fixed 96 DPI.</summary>
        Public Function UnitToPixelRatio(scaleMode As Integer, isHorizontal As Boolean) As Single
            Select Case scaleMode
                Case 1 : Return 15.0F
                Case 2 : Return 0.75F
                Case 4 : Return If(isHorizontal, 15.0F / 120.0F, 15.0F / 240.0F)
                Case 5 : Return 1.0F / 96.0F
                Case 6 : Return 25.4F / 96.0F
                Case 7 : Return 2.54F / 96.0F
                Case 8 : Return 2540.0F / 96.0F
                Case Else : Return 1.0F
            End Select
        End Function

        ''' <summary>
        ''' Raises an event that a converted user control declares with a generated delegate: each
        ''' handler of the event goes through the dispatcher generated for that delegate (the
        ''' delegate's name with EventDispatcher for EventHandler), which writes ByRef arguments back.
        ''' </summary>
        Public Sub DispatchEvent(sender As Object, eventName As String, args As Object())
            Dim field As FieldInfo = Nothing
            Dim type As Type = sender.GetType()
            While field Is Nothing AndAlso type IsNot Nothing
                field = type.GetField(eventName & "Event", BindingFlags.Instance Or BindingFlags.NonPublic)
                type = type.BaseType
            End While
            Dim handlers = TryCast(field?.GetValue(sender), [Delegate])
            If handlers Is Nothing Then Return
            For Each handler As [Delegate] In handlers.GetInvocationList()
                Dim dispatcher As Type = handler.GetType().Assembly.GetType(handler.GetType().FullName.Replace("EventHandler", "EventDispatcher"))
                DirectCast(Activator.CreateInstance(dispatcher), Events.VB6EventDispatcherBase).Dispatch(handler, -1, args)
            Next
        End Sub

        ''' <summary>The designer field name of a VB6 control reference: "Text1(3)" gives "Text1_003".</summary>
        Public Function GetNetControlName(ctrlRef As String) As String
            Dim m As Match = Regex.Match(ctrlRef, "^(?<n>.+?)\((?<i>\d+)\)$")
            If Not m.Success Then Return ctrlRef
            Return String.Format("{0}_{1:000}", m.Groups("n").Value, Integer.Parse(m.Groups("i").Value, CultureInfo.InvariantCulture))
        End Function
    End Module

    ''' <summary>A module, so converted code calls its members unqualified.</summary>
    Public Module VB6Support
        ''' <summary>A VB6 date serial to a Date (OLE automation semantics).</summary>
        Public Function DoubleToDate6(value As Double) As Date
            Return Date.FromOADate(value)
        End Function

        ''' <summary>An OLE_COLOR (RGB or system color index) to a Color.</summary>
        Public Function FromOleColor6(value As Integer) As Color
            Return ColorTranslator.FromOle(value)
        End Function

        ''' <summary>VB6 "String = ByteArray": the bytes taken as UTF-16LE.</summary>
        Public Function ByteArrayToString6(bytes As Byte()) As String
            Dim text As String = Encoding.Unicode.GetString(bytes)
            If bytes.Length Mod 2 = 1 Then text &= ChrW(bytes(bytes.Length - 1))
            Return text
        End Function
    End Module

    Public NotInheritable Class SupportMethods
        Private Sub New()
        End Sub

        ''' <summary>Twips per pixel at a fixed 96 DPI.</summary>
        Public Shared Function PixelsToTwipsX(value As Double) As Double
            Return value * 15
        End Function

        Public Shared Function PixelsToTwipsY(value As Double) As Double
            Return value * 15
        End Function
    End Class

    Public NotInheritable Class VB6Methods
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A VB6 date literal (US forms, e.g. "12/31/1999 10:00 PM"); a time alone falls on
        ''' 1899-12-30 as in VB6.
        ''' </summary>
        Public Shared Function CDate6(value As Object) As Date
            Dim text As String = Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
            Dim result As Date = Date.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault)
            If result.Date = Date.MinValue Then result = New Date(1899, 12, 30).Add(result.TimeOfDay)
            Return result
        End Function
    End Class

    ''' <summary>A VB6 fixed-length string: it starts as null chars, and a value is padded with spaces or cut to its length.</summary>
    Public Class VB6FixedString
        Implements ICloneable

        Private _value As String

        Public Sub New(length As Integer)
            _value = GetEmptyBuffer(length)
        End Sub

        Public Property Value As String
            Get
                Return _value
            End Get
            Set(value As String)
                _value = Truncate(value, _value.Length)
            End Set
        End Property

        Public Function Clone() As VB6FixedString
            Return DirectCast(MemberwiseClone(), VB6FixedString)
        End Function

        Private Function Clone_() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        Public Shared Function GetEmptyBuffer(length As Integer) As String
            Return New String(ControlChars.NullChar, length)
        End Function

        ''' <summary>Pads with padChar or cuts to exactly length chars; Nothing counts as "".</summary>
        Public Shared Function Truncate(value As String, length As Integer, Optional padChar As Char = " "c) As String
            If value Is Nothing Then value = ""
            If value.Length >= length Then Return value.Substring(0, length)
            Return value.PadRight(length, padChar)
        End Function
    End Class

    Public NotInheritable Class VB6VariantMethods
        Private Sub New()
        End Sub

        ''' <summary>Unwraps a VB6Variant; any other value is returned unchanged.</summary>
        Public Shared Function GetVB6VariantValue(value As Object) As Object
            Dim v = TryCast(value, VB6Variant)
            Return If(v Is Nothing, value, v.Value)
        End Function
    End Class

    ''' <summary>A dictionary keyed by names, which VB compares ignoring case.</summary>
    Public Class StringDictionary(Of T)
        Inherits Dictionary(Of String, T)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Function GetValue(key As String, defaultValue As T) As T
            Dim result As T = Nothing
            Return If(TryGetValue(key, result), result, defaultValue)
        End Function
    End Class

    ''' <summary>As StringDictionary, but reading a missing key gives Nothing.</summary>
    Public Class StringDictionary2(Of T)
        Inherits StringDictionary(Of T)

        Default Public Overloads Property Item(key As String) As T
            Get
                Return GetValue(key, Nothing)
            End Get
            Set(value As T)
                MyBase.Item(key) = value
            End Set
        End Property
    End Class

End Namespace
