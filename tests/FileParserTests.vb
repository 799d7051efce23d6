' The parsing rules of FileParser, on one small project written to a temp folder and run through
' Parse and Analyze (statement parsing only).
Public Class FileParserTests
    Implements IClassFixture(Of FileParserTests.ParsedProject)

    ''' <summary>
    ''' Fixture shared by the tests of FileParserTests through IClassFixture: its constructor writes
    ''' the project, parses and analyzes it once, and Dispose deletes the folder.
    ''' </summary>
    Public Class ParsedProject
        Implements IDisposable

        ''' <summary>
        ''' A GUID in the folder name keeps this fixture's files apart from any other run in the
        ''' temp folder.
        ''' </summary>
        Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "fileparser_" & Guid.NewGuid().ToString("N"))
        Public ReadOnly Project As VBProject

        Public Sub New()
            Directory.CreateDirectory(_dir)
            ' CondComp sets FLAG to 1, which selects the #ElseIf branch of M.bas; Startup names
            ' Sub Main, which the module declares.
            Write("P.vbp", "Type=Exe", "Form=F.frm", "Module=M; M.bas", "Startup=""Sub Main""", "Name=""P""", "CondComp=""FLAG = 1""")
            Write("M.bas", "Attribute VB_Name = ""M""", "Option Explicit", "DefInt I-K, N", "DefStr S",
                  "Public Declare Function GetIt _", "    Lib ""k32"" Alias ""GetItA"" ( _", "    ByVal a As Long, _", "    b As String) As Long",
                  "#If FLAG = 2 Then", "Public Const MODE = ""two""", "#ElseIf FLAG = 1 Then", "Public Const MODE = ""one""",
                  "#Else", "Public Const MODE = ""other""", "#End If",
                  "Sub Main()", "    Dim i, s, x", "    i = 1: s = ""a"": x = 2", "End Sub", "")
            ' The form nests an option button in a frame, gives the button a Font property block,
            ' points the text box at F.frx, declares Lbl twice with indexes 0 and 1, and adds a
            ' two-level menu.
            Write("F.frm", "VERSION 5.00", "Begin VB.Form F", "   Caption = ""F""",
                  "   Begin VB.Frame Frame1", "      Caption = ""Fr""", "      Begin VB.OptionButton Opt1", "         Caption = ""A""", "      End", "   End",
                  "   Begin VB.CommandButton Cmd", "      BeginProperty Font", "         Name = ""Arial""", "      EndProperty", "      Height = 375", "   End",
                  "   Begin VB.TextBox Txt", "      Text = $""F.frx"":0010", "   End",
                  "   Begin VB.Label Lbl", "      Caption = ""One""", "      Index = 0", "   End",
                  "   Begin VB.Label Lbl", "      Caption = ""Two""", "      Index = 1", "   End",
                  "   Begin VB.Menu mnuFile", "      Caption = ""&File""", "      Begin VB.Menu mnuExit", "         Caption = ""E&xit""", "      End", "   End",
                  "End", "Attribute VB_Name = ""F""", "Option Explicit",
                  "Private Sub Cmd_Click()", "    Me.Caption = ""x""", "End Sub", "")
            TranslateHelpers.ApplyApplicationSettings()
            Dim sol As New VBSolution(Path.Combine(_dir, "P.vbp"))
            ' Analyze runs after Parse; the tests read both the parsed statements and the declared
            ' symbols, implicit types and control arrays.
            sol.Parse()
            sol.Analyze()
            Project = sol.Projects.Single()
        End Sub

        ''' <summary>
        ''' Lines are joined with vbCrLf and no break is added at the end, so a file ends with a
        ''' line break only when its list ends with "".
        ''' </summary>
        Private Sub Write(name As String, ParamArray lines As String())
            File.WriteAllText(Path.Combine(_dir, name), String.Join(vbCrLf, lines))
        End Sub

        ''' <summary>
        ''' Single throws when no item or more than one item has the name, so a missing or
        ''' duplicated item fails the test.
        ''' </summary>
        Public Function Item(name As String) As VBProjectItem
            Return Project.ProjectItems.Single(Function(i) i.Name = name)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(_dir, True)
        End Sub
    End Class

    Private ReadOnly _p As ParsedProject

    Public Sub New(p As ParsedProject)
        _p = p
    End Sub

    <Fact>
    Public Sub ContinuationsAndSeparatorsShapeStatements()
        Dim m = _p.Item("M")
        ' Four physical lines joined by " _" are one Declare with both parameters.
        Assert.Single(m.Statements, Function(s) s.Keyword = "declare function")
        Dim decl = m.Symbol.Symbols("GetIt")
        Assert.Equal("k32#GetItA", decl.Value)
        Assert.Equal({"a", "b"}, decl.Parameters.Cast(Of VBSymbol).Select(Function(p) p.Name).ToArray())
        ' One line with two ":" gives three statements, the first two ending in the separator.
        Dim line = m.Statements.Single(Function(s) s.CodeText = "i = 1").Line
        ' Remarks and empty statements on the same line are left out, which leaves only the three
        ' assignments.
        Dim assigns = m.Statements.Where(Function(s) s.Line = line AndAlso Not s.IsRemarkOrEmpty()).ToList()
        Assert.Equal({"i = 1", "s = ""a""", "x = 2"}, assigns.Select(Function(s) s.CodeText).ToArray())
        ' Each delimiter is what ended its statement: the separator with its spaces for the first
        ' two, the line break for the last.
        Assert.Equal({" : ", " : ", vbCrLf}, assigns.Select(Function(s) s.Delimiter).ToArray())
    End Sub

    <Fact>
    Public Sub DefRangesAndIfBranchesDeclare()
        Dim m = _p.Item("M")
        Assert.Equal({"Integer", "Integer", "Integer", "Integer", "String", "Variant"}, {"I", "J", "K", "N", "S", "X"}.Select(Function(c) m.ImplicitTypes(AscW(c) - AscW("A"c))).ToArray())
        Dim main = m.Symbol.Symbols("Main")
        Assert.Equal({"Integer", "String", "Variant"}, {"i", "s", "x"}.Select(Function(n) main.Symbols(n).TypeName).ToArray())
        ' Only the branch taken with the project's CondComp declares; the others are ignored.
        Assert.Equal("""one""", m.Symbol.Symbols("MODE").Value)
        ' Two statements carry the ignored§ keyword, and only one of the three Const lines in the
        ' source remains a Const.
        Assert.Equal(2, m.Statements.Where(Function(s) s.Keyword = "ignored§").Count())
        Assert.Equal(1, m.Statements.Where(Function(s) s.Keyword = "const").Count())
        ' A Sub Main of a module is the project's own.
        Assert.Equal("M", _p.Project.SubMainModule)
    End Sub

    <Fact>
    Public Sub DesignerBlocksBuildTheComponentTree()
        Dim f = _p.Item("F")
        Dim root = f.Component
        Assert.Equal("VB.Form", root.TypeName)
        ' Opt1 is found from the form, yet its Container is Frame1, not the form.
        Assert.Equal("Frame1", root.GetChildComponent("Opt1", True).Container.Name)
        Dim cmd = root.GetChildComponent("Cmd")
        ' A property set inside a BeginProperty block is read by a dotted name: the block name,
        ' then the property.
        Assert.Equal("Arial", cmd.GetPropertyValue("Font.Name", ""))
        Assert.Equal("375", cmd.GetPropertyValue("Height", ""))
        ' $"x.frx":0010 is kept as the long-string marker and the offset.
        Assert.Equal(ChrW(8) & "0010", root.GetChildComponent("Txt").GetPropertyValue("Text", ""))
        ' Top-level menus go under one main menu; submenus stay under their menu.
        Dim mainMenu = root.Components.Single(Function(c) c.TypeName = "VB.MainMenu")
        Assert.Equal("mnuFile", mainMenu.Components.Single().Name)
        Assert.Equal("mnuExit", mainMenu.Components.Single().Components.Single().Name)
        ' Both Lbl elements are one control array with one symbol.
        Dim lbl = f.ControlArrays("Lbl")
        ' The elements come back in index order, so their captions read One, Two.
        Assert.Equal({"One", "Two"}, lbl.Select(Function(c) c.GetPropertyValue("Caption", "")).ToArray())
        ' Both elements share one symbol object, which is marked as an array, and the form
        ' declares Lbl only once.
        Assert.Same(lbl(0).Symbol, lbl(1).Symbol)
        Assert.True(lbl(0).Symbol.IsArray)
        Assert.Equal(1, f.Symbol.Symbols.Cast(Of VBSymbol).Count(Function(s) s.Name = "Lbl"))
        ' Me is declared, typed with the form itself.
        Dim meSymbol = f.PrivateSymbols("Me")
        Assert.Same(f.Symbol, meSymbol.TypeSymbol)
    End Sub
End Class
