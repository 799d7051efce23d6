' Forms convert through the VBLibrary control classes: each .frm value is rendered by the .NET type of
' the property it lands on, code members resolve on the class, and an event procedure gets its Handles
' clause when the class declares that event with the procedure's VB6 signature.
Public Class FormConversionTests
    Implements IClassFixture(Of FormConversionTests.ConvertedForm)

    ''' <summary>One small project written to a temp folder and run through Parse, Process, Convert and Write.</summary>
    Public Class ConvertedForm
        Implements IDisposable

        ''' <summary>
        ''' A GUID in the folder name keeps each fixture's files apart in the temp folder.
        ''' </summary>
        Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "formconv_" & Guid.NewGuid().ToString("N"))
        ' The generated files, one trimmed line an item.
        Public ReadOnly Designer As String()
        ''' <summary>
        ''' Designer holds F.Designer.vb and Code holds F.vb. Trimming lets the assertions match
        ''' whole lines without their indentation.
        ''' </summary>
        Public ReadOnly Code As String()

        Public Sub New()
            Directory.CreateDirectory(_dir)
            ' Startup names the form F, not a Sub Main.
            File.WriteAllText(Path.Combine(_dir, "P.vbp"), "Type=Exe" & vbCrLf & "Form=F.frm" & vbCrLf & "Startup=""F""" & vbCrLf & "Name=""P""" & vbCrLf)
            ' The values cover each rendering path tested below: a string, a -1 boolean, a number,
            ' a hex colour, an enum value with a trailing remark, a Font block and two .frx
            ' references. Command1_Tick is checked to get no Handles clause.
            File.WriteAllText(Path.Combine(_dir, "F.frm"), String.Join(vbCrLf,
                "VERSION 5.00", "Begin VB.Form F", "   Caption = ""F""", "   ClientHeight = 3000", "   ClientWidth = 4000",
                "   Begin VB.TextBox Text1", "      Left = 120", "      Top = 120", "      Width = 1200", "      Height = 300",
                "      Text = ""hello""", "      Locked = -1  'True", "      MaxLength = 40", "   End",
                "   Begin VB.Label Label1", "      Alignment = 2  'Center", "      BackColor = &H00FFFFFF&", "      Caption = ""L""",
                "      BeginProperty Font", "         Name = ""Arial""", "         Size = 9.75", "         Charset = 0", "         Weight = 700",
                "         Underline = 0   'False", "         Italic = 0   'False", "         Strikethrough = 0   'False", "      EndProperty", "   End",
                "   Begin VB.ListBox List1", "      ItemData = ""F.frx"":000A", "      List = ""F.frx"":0000", "   End",
                "   Begin VB.CommandButton Command1", "      Caption = ""OK""", "   End",
                "End", "Attribute VB_Name = ""F""", "Option Explicit", "",
                "Private Sub Text1_Change()", "    Text1.SelStart = 0", "    List1.AddItem ""x""", "End Sub",
                "Private Sub Text1_KeyPress(KeyAscii As Integer)", "    KeyAscii = 0", "End Sub",
                "Private Sub Command1_Click()", "End Sub",
                "Private Sub Command1_Tick()", "End Sub",
                "Private Sub Form_Load()", "End Sub", ""))
            ' The List and ItemData of List1: a count, two bytes, then each item's length and text.
            File.WriteAllBytes(Path.Combine(_dir, "F.frx"), {2, 0, 0, 0, 1, 0, 65, 1, 0, 66, 2, 0, 0, 0, 1, 0, 55, 1, 0, 56})
            TranslateHelpers.ApplyApplicationSettings()
            Dim sol As New VBSolution(Path.Combine(_dir, "P.vbp"))
            sol.Parse()
            ' OutputPath is set before Process, Convert and Write, and the generated files are
            ' read from the folder of the output project file.
            sol.OutputPath = Path.Combine(_dir, "out")
            sol.Process()
            sol.Convert()
            sol.Write()
            Dim folder = Path.GetDirectoryName(sol.Projects.Single().OutputProjectFile)
            Designer = File.ReadAllLines(Path.Combine(folder, "F.Designer.vb")).Select(Function(l) l.Trim()).ToArray()
            Code = File.ReadAllLines(Path.Combine(folder, "F.vb")).Select(Function(l) l.Trim()).ToArray()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(_dir, True)
        End Sub
    End Class

    Private ReadOnly _form As ConvertedForm

    Public Sub New(form As ConvertedForm)
        _form = form
    End Sub

    <Fact>
    Public Sub ControlsAreDeclaredWithTheirLibraryClasses()
        ' WithEvents on the control field is what lets the Handles clauses in F.vb bind to the
        ' control's events.
        Assert.Contains("Public WithEvents Text1 As VBLibrary.VB6TextBox", _form.Designer)
        ' No line may mention VB6Placeholder, so every control of this form must map to a library
        ' class.
        Assert.DoesNotContain(_form.Designer, Function(l) l.Contains("VB6Placeholder"))
    End Sub

    <Fact>
    Public Sub StringsBooleansAndNumbersRenderByPropertyType()
        Assert.Contains("Me.Text1.Text = ""hello""", _form.Designer)
        ' Locked = -1 arrives as ReadOnly = True: VB6 stores True as -1, and the value is written
        ' to the .NET property name.
        Assert.Contains("Me.Text1.ReadOnly = True", _form.Designer)
        Assert.Contains("Me.Text1.MaxLength = 40", _form.Designer)
    End Sub

    <Fact>
    Public Sub ColoursEnumsAndFontsRenderByPropertyType()
        ' The hex value &H00FFFFFF& comes out as the named colour White.
        Assert.Contains("Me.Label1.BackColor = System.Drawing.Color.White", _form.Designer)
        Assert.Contains("Me.Label1.Alignment = VBLibrary.VBRUN.AlignmentConstants.vbCenter", _form.Designer)
        ' Only the start of the line is compared, so the arguments after FontStyle.Bold are not
        ' checked. Weight 700 is what gives Bold.
        Assert.Contains(_form.Designer, Function(l) l.StartsWith("Me.Label1.Font = New System.Drawing.Font(""Arial"", 9.75!, System.Drawing.FontStyle.Bold,", StringComparison.Ordinal))
    End Sub

    <Fact>
    Public Sub EventProceduresWithTheVB6SignatureGetHandles()
        Assert.Contains("Private Sub Text1_Change() Handles Text1.Change", _form.Code)
        ' KeyAscii gains an explicit ByRef and becomes Short, because VB6 passes parameters ByRef
        ' by default and its Integer is 16-bit.
        Assert.Contains("Private Sub Text1_KeyPress(ByRef KeyAscii As Short) Handles Text1.KeyPress", _form.Code)
        Assert.Contains("Private Sub Command1_Click() Handles Command1.Click", _form.Code)
        ' The whole line is matched, so a Handles clause on Command1_Tick would fail the test.
        Assert.Contains("Private Sub Command1_Tick()", _form.Code)
    End Sub

    <Fact>
    Public Sub FormEventsComeFromTheFormClass()
        ' A form event binds through MyBase, not through a control field.
        Assert.Contains("Private Sub Form_Load() Handles MyBase.Load", _form.Code)
    End Sub

    <Fact>
    Public Sub ListItemsAreReadFromTheFrx()
        ' The expected designer line holds literal backslash-r sequences and pairs each list item
        ' with its data value.
        Assert.Contains("Me.List1.ItemDataValues = ""A\r7\rB\r8""", _form.Designer)
    End Sub

    <Fact>
    Public Sub CodeMembersResolveOnTheControlClasses()
        ' SelStart comes out as SelectionStart on the control class.
        Assert.Contains("Text1.SelectionStart = 0", _form.Code)
        Assert.Contains("List1.AddItem(""x"")", _form.Code)
        ' The converted code may carry no CONVERSAO_AVISO or CONVERSAO_ERRO marker.
        Assert.DoesNotContain(_form.Code, Function(l) l.Contains("CONVERSAO_AVISO") OrElse l.Contains("CONVERSAO_ERRO"))
    End Sub
End Class
