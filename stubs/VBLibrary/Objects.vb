' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' The classes that replace VB6's global objects (App, Screen, Clipboard, Forms, Printer, ...), OLE
' drag-and-drop data and the VBScript regular expressions, tagged with their VB6 names. Their members
' forward to the .NET object that holds the value, or only hold it.
Option Strict On

Imports System.IO
Imports System.Diagnostics
Imports System.Linq
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports VBLibrary.VBRUN

Namespace VBLibrary

    <VB6Object("VB.App")>
    Public Class VB6App
        Public Property Title As String = ""
        Public Property HelpFile As String = ""
        Public Property TaskVisible As Boolean = True

        Public ReadOnly Property Path As String
            Get
                Return Application.StartupPath
            End Get
        End Property

        Public ReadOnly Property EXEName As String
            Get
                Return IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)
            End Get
        End Property

        Public ReadOnly Property Major As Short
            Get
                Return CShort(Version.Major)
            End Get
        End Property

        Public ReadOnly Property Minor As Short
            Get
                Return CShort(Version.Minor)
            End Get
        End Property

        Public ReadOnly Property Revision As Short
            Get
                Return CShort(Version.Build)
            End Get
        End Property

        Private ReadOnly Property Version As Version
            Get
                Return If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly()).GetName().Version
            End Get
        End Property
    End Class

    <VB6Object("VB.Screen")>
    Public Class VB6Screen
        ''' <summary>
        ''' Only held here: setting it changes no cursor, whereas VB6's Screen.MousePointer sets the
        ''' mouse pointer for the whole application.
        ''' </summary>
        Public Property MousePointer As MousePointerConstants

        Public ReadOnly Property ActiveForm As Form
            Get
                Return Form.ActiveForm
            End Get
        End Property

        Public ReadOnly Property ActiveControl As Control
            Get
                Return If(Form.ActiveForm Is Nothing, Nothing, Form.ActiveForm.ActiveControl)
            End Get
        End Property

        ''' <summary>Twips per pixel, at the fixed 96 DPI the converted designer code uses.</summary>
        Public ReadOnly Property TwipsPerPixelX As Single
            Get
                Return CSng(SupportMethods.PixelsToTwipsX(1))
            End Get
        End Property

        Public ReadOnly Property TwipsPerPixelY As Single
            Get
                Return CSng(SupportMethods.PixelsToTwipsY(1))
            End Get
        End Property

    End Class

    <VB6Object("VB.Clipboard")>
    Public Class VB6Clipboard
        Public Sub Clear()
            Clipboard.Clear()
        End Sub

        ''' <summary>
        ''' Format is ignored and plain text always comes back, whereas VB6's Clipboard.GetText
        ''' returns the data in the format asked for, such as RTF.
        ''' </summary>
        Public Function GetText(Optional Format As ClipBoardConstants = ClipBoardConstants.vbCFText) As String
            Return Clipboard.GetText()
        End Function

        ''' <summary>
        ''' Format is ignored here too, so the text is always stored as plain text.
        ''' </summary>
        Public Sub SetText(Str As String, Optional Format As ClipBoardConstants = ClipBoardConstants.vbCFText)
            Clipboard.SetText(Str)
        End Sub

        Public Function GetFormat(Format As ClipBoardConstants) As Boolean
            ' Every format other than vbCFText is answered by whether an image is present, whereas
            ' VB6 checks the format asked for, such as vbCFFiles or vbCFRTF.
            Return If(Format = ClipBoardConstants.vbCFText, Clipboard.ContainsText(), Clipboard.ContainsImage())
        End Function
    End Class

    <VB6Object("VB.Forms", DefaultMember:="Item")>
    Public Class VB6Forms
        Public ReadOnly Property Count As Integer
            Get
                Return Application.OpenForms.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Form
            Get
                Return Application.OpenForms(Index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Empty in this stub, whereas VB6's Licenses collection has members such as Add, Item and
    ''' Count.
    ''' </summary>
    <VB6Object("VB.Licenses")>
    Public Class VB6Licenses
    End Class

    ''' <summary>
    ''' These properties only hold values, and no methods such as Print or EndDoc exist, which VB6's
    ''' Printer has.
    ''' </summary>
    <VB6Object("VB.Printer")>
    Public Class VB6Printer
        Public Property DeviceName As String = ""
        Public Property Copies As Short = 1
        Public Property Orientation As Short = 1
        Public Property ScaleMode As ScaleModeConstants = ScaleModeConstants.vbTwips
        Public Property CurrentX As Single
        Public Property CurrentY As Single
    End Class

    <VB6Object("VB.Printers")>
    Public Class VB6Printers
    End Class

    ' OLE drag-and-drop data.
    <VB6Object("VBRUN.DataObject")>
    Public Class VB6DataObject
        Private ReadOnly _data As New DataObject()

        Public ReadOnly Property Files As VB6DataObjectFiles
            Get
                Return New VB6DataObjectFiles(_data.GetFileDropList())
            End Get
        End Property

        Public Function GetData(Format As Short) As Object
            Return _data.GetData(DataFormats.GetFormat(Format).Name)
        End Function

        Public Function GetFormat(Format As Short) As Boolean
            Return _data.GetDataPresent(DataFormats.GetFormat(Format).Name)
        End Function

        Public Sub SetData(Optional Value As Object = Nothing, Optional Format As Object = Nothing)
            _data.SetData(DataFormats.GetFormat(CInt(If(Format, 1))).Name, Value)
        End Sub
    End Class

    <VB6Object("VBRUN.DataObjectFiles", DefaultMember:="Item")>
    Public Class VB6DataObjectFiles
        Inherits VB6ReadOnlyList(Of String)

        Friend Sub New(files As Collections.Specialized.StringCollection)
            MyBase.New(files.Cast(Of String)(), 1)
        End Sub
    End Class

    ' VBScript regular expressions over .NET's Regex.
    <VB6Object("VBScript_RegExp_55.RegExp")>
    Public Class VB6RegExp
        Public Property Pattern As String = ""
        Public Property IgnoreCase As Boolean
        Public Property [Global] As Boolean
        Public Property MultiLine As Boolean

        Private Function Build() As Regex
            Return New Regex(Pattern, If(IgnoreCase, RegexOptions.IgnoreCase, RegexOptions.None) Or If(MultiLine, RegexOptions.Multiline, RegexOptions.None))
        End Function

        Public Function Test(SourceString As String) As Boolean
            Return Build().IsMatch(SourceString)
        End Function

        Public Function Replace(SourceString As String, ReplaceString As Object) As String
            Return Build().Replace(SourceString, CStr(ReplaceString), If([Global], -1, 1))
        End Function

        Public Function Execute(SourceString As String) As VB6MatchCollection
            Dim found As MatchCollection = Build().Matches(SourceString)
            Return New VB6MatchCollection(found.Cast(Of Match)().Take(If([Global], found.Count, 1)))
        End Function
    End Class

    <VB6Object("VBScript_RegExp_55.Match", DefaultMember:="Value")>
    Public Class VB6Match
        Friend Sub New(match As Match)
            Value = match.Value
            FirstIndex = match.Index
            Length = match.Length
            SubMatches = New VB6SubMatches(match.Groups.Cast(Of Group)().Skip(1).Select(Function(g) g.Value))
        End Sub

        Public ReadOnly Property Value As String
        Public ReadOnly Property FirstIndex As Integer
        Public ReadOnly Property Length As Integer
        Public ReadOnly Property SubMatches As VB6SubMatches
    End Class

    <VB6Object("VBScript_RegExp_55.MatchCollection", DefaultMember:="Item")>
    Public Class VB6MatchCollection
        Inherits VB6ReadOnlyList(Of VB6Match)

        Friend Sub New(matches As IEnumerable(Of Match))
            MyBase.New(matches.Select(Function(m) New VB6Match(m)), 0)
        End Sub
    End Class

    ''' <summary>The capture groups after the whole match, from 0.</summary>
    <VB6Object("VBScript_RegExp_55.SubMatches", DefaultMember:="Item")>
    Public Class VB6SubMatches
        Inherits VB6ReadOnlyList(Of String)

        Friend Sub New(values As IEnumerable(Of String))
            MyBase.New(values, 0)
        End Sub
    End Class

    ''' <summary>Base of the read-only collections above, indexed from a first index.</summary>
    Public Class VB6ReadOnlyList(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly _items As List(Of T)
        Private ReadOnly _first As Integer

        Friend Sub New(items As IEnumerable(Of T), first As Integer)
            _items = items.ToList()
            _first = first
        End Sub

        Default Public ReadOnly Property Item(Index As Integer) As T
            Get
                Return _items(Index - _first)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        <Runtime.InteropServices.DispId(-4)>
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ' DAO objects returned by the engine's mirrors; untagged, so the DAO library itself still
    ' comes from its type library.
    Public Class DAODBEngine : End Class
    Public Class DAOErrors : End Class

End Namespace
