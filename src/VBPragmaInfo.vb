Imports System.Text.RegularExpressions
Imports VBLibrary
Imports System.Xml

Public Class VBPragmaInfo : Implements IComparable

    Public Shared ReadOnly AllPragmas As New List(Of VBPragmaInfo)
    Public Shared ReadOnly PragmaDictionary As New Dictionary(Of String, VBPragmaInfo)

    Public ReadOnly Alt As String
    Public ReadOnly Behavior As PragmaBehavior
    Public ReadOnly Description As String
    Public ReadOnly Level As Int32
    Public ReadOnly MinArgs As Int32
    Public ReadOnly MultiAllowed As Boolean
    Public ReadOnly Name As String
    Public ReadOnly NoQuotes As Boolean
    Public ReadOnly Parameters As New List(Of VBPragmaParameterInfo)
    Public ReadOnly Recurse As Boolean
    Public ReadOnly ScopeRegex As Regex

    Shared Sub New()
        'Creates a list of valid pragmas
        Dim xDoc As New XmlDocument
        xDoc.LoadXml(ResourceUtils.GetManifestResourceFile("VBPragmaInfos.xml"))
        For Each elem As XmlElement In xDoc.SelectNodes("//pragmas/pragma")
            Dim pi As New VBPragmaInfo(elem)
            AllPragmas.Add(pi)
            PragmaDictionary.Add(pi.Name.ToLower, pi)
            ' The alias is registered only when it differs from the name. Dictionary.Add throws on
            ' a duplicate key, so names and aliases must be unique across the resource.
            If pi.Name.ToLower <> pi.Alt.ToLower Then PragmaDictionary.Add(pi.Alt.ToLower, pi)
        Next
        ' Orders the list by Name through CompareTo.
        AllPragmas.Sort()
    End Sub

    Private Sub New(ByVal elem As XmlElement)
        Name = elem.GetAttribute("name")
        Alt = elem.GetAttribute("alt")
        ScopeRegex = New Regex("^" & elem.GetAttribute("validScopes") & "$", RegexOptions.IgnoreCase)
        MinArgs = elem.GetAttribute("minArgs")
        MultiAllowed = elem.GetAttribute("multiAllowed")
        Behavior = ParseEnum(Of PragmaBehavior)(elem.GetAttribute("behavior"))
        Me.Description = FormatCode(StripRedundantWhiteSpaces(elem.GetElementsByTagName("description")(0).InnerText))
        ' Recursion is on unless dontRecurse is exactly "true".
        Recurse = elem.GetAttribute("dontRecurse") <> "true"
        NoQuotes = (elem.GetAttribute("noQuotes") = "true")
        Dim lev As String = elem.GetAttribute("lev")
        ' A missing or non-numeric lev leaves Level at 0.
        If IsNumeric(lev) Then Level = CInt(lev)

        For Each xParam As XmlElement In elem.SelectNodes("params/param")
            Dim p As New VBPragmaParameterInfo(xParam)
            Parameters.Add(p)
        Next
    End Sub

    Public Function CompareTo(ByVal obj As Object) As Int32 Implements IComparable.CompareTo
        Return Name.CompareTo(CType(obj, VBPragmaInfo).Name)
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Public ReadOnly Property AltName() As String
        Get
            Return Alt
        End Get
    End Property

End Class

Public Class VBPragmaParameterInfo

    Public ReadOnly DefaultValue As String
    Public ReadOnly Description As String
    Public ReadOnly Name As String
    Public ReadOnly ValidationRegex As Regex

    Friend Sub New(ByVal elem As XmlElement)
        Me.Name = elem.GetAttribute("name")
        ' VBPragma substitutes DefaultValue when an argument is missing or empty, then tests it
        ' against this pattern.
        Me.ValidationRegex = New Regex("^" & elem.GetAttribute("validValues") & "$", RegexOptions.IgnoreCase)
        Me.DefaultValue = elem.GetAttribute("default")
        Me.Description = FormatCode(StripRedundantWhiteSpaces(elem.GetElementsByTagName("description")(0).InnerText))
    End Sub

End Class
