' Maps types and values between .NET and VB6 spellings during translation. It picks a common type
' name for two operands, narrows a numeric value to a small fitting type, renames identifiers that
' clash with reserved words, and renders constants as VB6 literal text. TranslateNetType first
' honors a VB6Object attribute on the type, and TranslateNetTypeName first searches the
' VB6ObjectAttributes lookup. ResetTables clears those shared lookups and then calls
' ParseAssembliesInFolder on the application directory. The remaining routines resize bitmap
' resource bytes, launch Visual Studio on a solution and store the target framework version.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Reflection
Imports System.Diagnostics
Imports VBLibrary

Imports VBLibrary.FunctionsExtensions
Imports VBLibrary.ExternalTypes.FrameworkTypes
Imports VBLibrary.ExternalTypes.MapIDETypes

Imports VBasic = Microsoft.VisualBasic.FileIO.FileSystem

Partial Public Module TranslateHelpers

    ''' <summary>Promotes 2 type names to a common, compatible type.</summary>
    Public Function PromoteTypeName(type As String, type2 As String, isMathOperation As Boolean, Optional methodSymbol As VBSymbol = Nothing) As String

        ' Math operations skip this block, so a numeric type can win over String, Boolean, arrays
        ' or Object further down.
        If Not isMathOperation Then 'for math operations the non-specific type should take precendence

            'promote VB type
            If IsAnyOf(type, type2) Then
                ' Identical names need no promotion, e.g. Long with Long gives Long.
                Return type
            ElseIf IsAnyOf(String.Empty, type, type2) Then
                ' If either name is empty the result is empty, so an untyped operand leaves the
                ' pair untyped.
                Return String.Empty
            ElseIf IsAnyOf("Object", type, type2) Then
                Return "Object"

            ElseIf type.EndsWithChar(")"c) Then
                ' A name ending in ')' is an array and survives only when paired with Variant:
                ' Long() with Variant gives Long(), but Long() with Integer gives Object.
                Return If(type2 = "Variant", type, "Object") 'precedes
            ElseIf type2.EndsWithChar(")"c) Then
                Return If(type = "Variant", type2, "Object") 'precedes

            ElseIf TypeNameIsForm(type, methodSymbol) AndAlso TypeNameIsForm(type2, methodSymbol) Then
                ' Two form types collapse to the default form type name rather than either
                ' specific form.
                Return DefaultFormType.Name
            End If

        End If

        ' The ladder is ordered by precedence and the first name found in either operand wins, so
        ' String beats Double, which beats Date, Single, Long, Integer, Byte and Boolean. In a
        ' math operation String yields Double, e.g. String with Integer gives Double.
        If IsAnyOf("String", type, type2) Then
            Return If(isMathOperation, "Double", "String")
        ElseIf IsAnyOf("Double", type, type2) Then
            Return "Double"
        ElseIf IsAnyOf("Date", type, type2) Then
            Return "Date"
        ElseIf IsAnyOf("Single", type, type2) Then
            Return "Single"
        ElseIf IsAnyOf("Long", type, type2) Then
            Return "Long"
        ElseIf IsAnyOf("Integer", type, type2) Then
            Return "Integer"
        ElseIf IsAnyOf("Byte", type, type2) Then
            Return "Byte"
        ElseIf IsAnyOf("Boolean", type, type2) Then
            ' Boolean in arithmetic yields Integer, so Boolean with Boolean gives Integer when
            ' isMathOperation is True.
            Return If(isMathOperation, "Integer", "Boolean")
        ElseIf EqualStrings(type, type2) Then
            Return type
        ElseIf isMathOperation Then
            Return "Double"
        ElseIf IsAnyOf(type, "Variant") Then
            Return type2
        ElseIf IsAnyOf(type2, "Variant") Then
            Return type
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>Promotes the given value by converting it to a different Type.</summary>
    Public Function PromoteValueType(value As Object, type As Type, type2 As Type) As Object

        'downgrade from Double to Single if not conflicting with another operand
        If type IsNot Types.Double AndAlso type2 IsNot Types.Double AndAlso
           Single.TryParse(value.ToString(), New Single) Then

            ' The Double check above means neither operand is Double and the value's text parses
            ' as Single. A Single operand keeps Single; otherwise the value narrows to Short when
            ' its text fits a Short and no operand is Integer, else Integer. For example, 100 with
            ' neither operand Integer becomes a Short, while 40000 becomes an Integer.
            If type Is Types.Single OrElse type2 Is Types.Single Then
                type = Types.Single

            ElseIf type IsNot Types.Integer AndAlso type2 IsNot Types.Integer AndAlso
                   Short.TryParse(value.ToString(), New Short) Then
                type = Types.Short
            Else
                type = Types.Integer
            End If
        Else
            ' Any Double operand, or text that does not parse as Single, forces Double.
            type = Types.Double
        End If

        ' Convert.ChangeType does the conversion and raises an exception if the value cannot be
        ' converted to the chosen type.
        Return Convert.ChangeType(value, type)
    End Function

    Private Function RegexUnescape(text As String) As String
        ' Only the escapes \n, \r, \t, \f and \\ are turned into their characters; other backslash
        ' sequences stay as written.
        Return Regex.Replace(text, "\\[nrtf\\]", AddressOf RegexUnescape_CBK)
    End Function

    Private Function RegexUnescape_CBK(m As Match) As String
        ' Each match is a two-character escape, which Regex.Unescape turns into its single
        ' character.
        Return Regex.Unescape(m.Value)
    End Function

    ''' <summary>Renames a reserved keyword or name by embedding it in brackets or appending "_RENAMED".</summary>
    Public Function RenameAsReserved(text As String, Optional appendRenamed As Boolean = False) As String
        If appendRenamed Then
            ' With appendRenamed, Next becomes Next_RENAMED; otherwise the name is wrapped by
            ' EmbedInBrackets.
            Return text & "_RENAMED"
        Else
            Return EmbedInBrackets(text)
        End If
    End Function

    ''' <summary>Renames an Enum Member Name by embedding it in brackets or appending "_RENAMED" to it,
    ''' and by replacing non-alphanumeric chars per underline.</summary>
    <Extension> <DebuggerStepThrough>
    Public Function RenameEnum(token As String) As String
        ' Existing brackets are removed first, so the character filter and the reserved lookups
        ' see the bare name.
        token = DropSquareBrackets(token)
        ' Any char that is not a letter, digit or underscore becomes an underscore, and a leading
        ' digit gets an underscore prefix: '2nd Value' becomes '_2nd_Value'.
        token = Regex.Replace(token, "[^\p{L}0-9_]", "_") 'replaces any non-alphanumeric chars
        token = Regex.Replace(token, "^(\d)", "_$1") 'prepends "_" to leading numeral
        ' Enum members are checked against both reserved keywords and type names, and are always
        ' bracketed rather than suffixed.
        If _reservedKeywords.Contains(token) OrElse _reservedTypeNames.Contains(token) Then token = RenameAsReserved(token)
        Return token
    End Function

    ''' <summary>Renames an identifier if it's a reserved word.</summary>
    <Extension> <DebuggerStepThrough>
    Public Function RenameIfReserved(token As String, Optional appendRenamed As Boolean = False) As String
        token = DropSquareBrackets(token)
        ' Spaces become underscores, but unlike RenameEnum other symbols are kept, and only
        ' keywords, not type names, trigger a rename.
        If token.ContainsChar(" "c) Then token = token.Replace(" "c, "_"c)
        If _reservedKeywords.Contains(token) Then token = RenameAsReserved(token, appendRenamed)
        Return token
    End Function

    ''' <summary>Renames a Type identifier if it's a reserved name.</summary>
    <Extension> <DebuggerStepThrough>
    Public Function RenameIfTypeName(token As String, Optional appendRenamed As Boolean = False) As String
        ' Only reserved type names are checked here; keywords are handled by RenameIfReserved.
        If _reservedTypeNames.Contains(token) Then token = RenameAsReserved(token, appendRenamed)
        Return token
    End Function

    ''' <summary>Renders the given value in VB6 code.</summary>
    <Extension> <DebuggerStepThrough>
    Public Function RenderConstantValue(value As Object) As String
        If value Is Nothing Then
            Return "Nothing"
        ElseIf TypeOf value Is String Then
            Return EmbedInQuotes(value.ToString)
        ElseIf TypeOf value Is Date Then
            Dim d = DirectCast(value, Date)
            ' The §n placeholders take arguments by index, which gives the month/day/year order of
            ' a VB6 date literal.
            Dim s = FormatCode("#§1/§2/§0", d.Year, d.Month, d.Day)
            ' The time part is appended only when hour, minute or second is nonzero; milliseconds
            ' are never rendered.
            If d.Hour <> 0 OrElse d.Minute <> 0 OrElse d.Second <> 0 Then
                s &= FormatCode(" §0:§1:§2", d.Hour, d.Minute, d.Second)
            End If
            Return s & "#"
        Else
            Return value.ToString
        End If
    End Function

    ''' <summary>Replace placeholders like %KEY% by their corresponding value.</summary>
    <Extension> <DebuggerStepThrough>
    Public Function ReplacePlaceholders(text As String, dict As Dictionary(Of String, String)) As String
        ' Keys are replaced in enumeration order, so a value that itself contains another %KEY%
        ' may be expanded by a later entry.
        For Each entry In dict
            text = text.Replace("%" & entry.Key & "%", entry.Value)
        Next
        Return text
    End Function

    ''' <summary>Resets tables and internal lookups.</summary>
    Public Sub ResetTables(force As Boolean)
        ImportTypeLibPragmas.Clear()
        AliasedTypeLibs.Clear()

        ' The search-path count is used as a Boolean, so any recorded path triggers the full
        ' reset.
        If force OrElse _dllSearchPaths.Count Then
            _parsedAssemblies.Clear()
            _dllSearchPaths.Clear()
            VB6MappedTypes.Clear()
            VB6ObjectAttributes.Clear()
            VB6MappedTypes.Clear()
            VB6ControlSupportTypes.Clear()

            ReferencedCOMTypeLibs.Clear()
            AddLibraryPathPragmas.Clear()

            'registers only dlls that are coupled with the app; that should accelerate load times significantly
            ParseAssembliesInFolder(My.Application.Info.DirectoryPath, False, DebugHelpers.LoadFilesOnStartup)
        End If
    End Sub

    ''' <summary>Resizes a bitmap and returns it as array of bytes.</summary>
    <DebuggerStepThrough>
    Friend Function ResizeBitmapResource(bytes() As Byte, newSize As Size) As Byte()
        Try
            ' The output is always 24-bit RGB, so any alpha channel is dropped, and the whole
            ' source rectangle is scaled into the new size.
            Using ms As New MemoryStream(bytes), sourceBitmap = New Bitmap(ms), resizedBitmap = New Bitmap(newSize.Width, newSize.Height, Imaging.PixelFormat.Format24bppRgb)
                Using g = Graphics.FromImage(resizedBitmap)
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    g.DrawImage(sourceBitmap, New Rectangle(0, 0, newSize.Width, newSize.Height), New Rectangle(0, 0, sourceBitmap.Width, sourceBitmap.Height), GraphicsUnit.Pixel)
                End Using
                Using outStream = New MemoryStream()
                    ' The result is saved as BMP whatever the input format was.
                    resizedBitmap.Save(outStream, Imaging.ImageFormat.Bmp)
                    Return outStream.ToArray()
                End Using
            End Using
        Catch
            ' Any failure, such as unreadable image data or an invalid size, returns the original
            ' bytes unchanged.
            Return bytes
        End Try
    End Function

    ''' <summary>Runs Visual Studio .NET, and loads the given solution</summary>
    Public Sub RunVisualStudio(solutionFile As String, Optional showMessageBox As Boolean = True)
        Dim exePath = FindVisualStudioPath()
        ' An empty path from FindVisualStudioPath means no installation was found.
        If exePath.Length = 0 Then
            If showMessageBox Then
                MessageBox.Show("Não foi possível executar o Microsoft Visual Studio", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                ' Without the message box the caller must handle this exception.
                Throw New Exception("Não foi possível executar o Microsoft Visual Studio")
            End If
        Else
            ' The solution path is quoted and embedded quotes are doubled, so a path with spaces
            ' arrives as a single argument.
            Process.Start(exePath, """" & solutionFile.Replace("""", """""") & """")
        End If
    End Sub

    Public Sub SetTargetFramework(version As Integer)
        GlobalTargetFramework = version
    End Sub

    ''' <summary>Returns the VB equivalent of a given .NET Type; it supports also arrays.</summary>
    <Extension> <DebuggerStepThrough>
    Public Function TranslateNetType(type As Type, prjItem As VBProjectItem) As String

        Dim suffix = String.Empty
        ' For arrays the attribute is read from the element type, so an array of a mapped type
        ' uses that type's VB6 name with '()' appended.
        Dim attr = GetCustomAttribute(Of VB6ObjectAttribute)(If(type.IsArray, type.GetElementType, type))
        If type.IsArray Then
            type = type.GetElementType : suffix = "()"
        End If

        If attr IsNot Nothing Then
            ' A mapped type needs its DLL referenced by the item's project before the name is
            ' used.
            prjItem.Project.EnsureDllIsReferenced(type)
            Return attr.TypeName & suffix
        End If

        If type.Namespace = "Microsoft.VisualBasic" Then
            Return type.Name & suffix
        End If

        ' System primitives map to VB6 widths: Int16 to Integer, Int32 and IntPtr to Long, e.g.
        ' Int32[] gives 'Long()'. Unlisted System types such as Int64 become Object.
        If type.Namespace = "System" Then
            Select Case type.Name
                Case "Int16" : Return "Integer" & suffix
                Case "Int32", "IntPtr" : Return "Long" & suffix
                Case "DateTime" : Return "Date" & suffix
                Case "Decimal" : Return "Currency" & suffix
                Case "Char" : Return "String" & suffix
                Case "Boolean", "Byte", "Single", "Double", "String" : Return type.Name & suffix
                Case "Object" : Return type.Name & suffix
                Case Else : Return "Object" & suffix
            End Select

        ElseIf type.Namespace.StartsWith("System.", StringComparison.Ordinal) Then
            ' Nested System namespaces get a few picture, font, color, form and control mappings;
            ' everything else there becomes Object.
            Select Case type.FullName
                Case "System.Drawing.Bitmap", "System.Drawing.Image"
                    Return "stdole.StdPicture" & suffix
                Case "System.Drawing.Font"
                    Return "stdole.StdFont" & suffix
                Case "System.Drawing.Icon"
                    Return "stdole.StdPicture" & suffix
                Case "System.Drawing.Color"
                    Return "Long" & suffix
                Case "System.Windows.Forms.Form"
                    Return "VB.Form" & suffix
                Case "System.Windows.Forms.Control"
                    Return "VB.Control" & suffix
                Case "System.Windows.Forms.Cursor"
                    Return "Object" & suffix
                Case "System.Windows.Forms.FormWindowState"
                    Return "VBRUN.FormWindowStateConstants" & suffix
            End Select
            Return "Object" & suffix

        ElseIf type.IsEnum Then
            Return "Integer" & suffix
        ElseIf IsLibraryName(type.FullName) Then
            Return "Object" & suffix
        End If

        ' Any remaining type keeps its full .NET name.
        Return type.FullName & suffix

    End Function

    ''' <summary>Returns a VB equivalent type for a given .NET Type name; it also supports VB6 names.</summary>
    <Extension>
    Public Function TranslateNetTypeName(typeName As String) As String
        ' Registered VB6 mappings take priority over the built-in list and match either the short
        ' or the full type name.
        For Each entry In VB6ObjectAttributes
            Dim t = entry.Key
            If IsAnyOf(typeName, t.Name, t.FullName) Then Return entry.Value.TypeName
        Next
        ' The built-in names compare case-insensitively through ToLower, so 'int32' and
        ' 'System.Int32' both give Long; unknown names are returned unchanged.
        Select Case typeName.ToLower
            Case "short", "int16", "system.int16" : Return "Integer"
            Case "integer", "int32", "system.int32" : Return "Long"
            Case "decimal", "system.decimal" : Return "Currency"
            Case "datetime", "system.datetime" : Return "Date"
            Case "control", "system.windows.forms.control" : Return "Control"
            Case "image", "system.drawing.image" : Return "stdole.StdPicture"
            Case Else
                Return typeName
        End Select
    End Function

#Region "Fields"

#End Region

End Module
