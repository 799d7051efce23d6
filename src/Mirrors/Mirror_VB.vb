' Declares VB6 mirror types whose members carry attributes that pair each VB6 name with a
' replacement name and a warning ID. The member bodies do no work: getters and functions return
' Nothing, and subs are empty, so only the signatures and attributes carry information.
' GlobalObject holds the global members, VB6Debug holds Debug's methods, and Control, Form and
' MDIForm are empty classes tagged with their VB6 names. VB6 and DAO are both aliases of
' VBLibrary, so DAO.DAODBEngine and VB6.DAOErrors resolve to the same namespace.
Imports VB6 = VBLibrary
Imports DAO = VBLibrary
Imports pd = System.Drawing.Printing
Imports winr = System.Windows.Forms
Imports Microsoft.VisualBasic.CompilerServices

Namespace Mirrors
''' <summary>
''' Container for nested mirror classes; each nested class carries a VB6Object attribute naming a
''' "VB." qualified type.
''' </summary>
Class Mirror_VB
    '* VBMigration mirror type for Global
    <StandardModule()> _
    <Global.VBLibrary.VB6Object("VB.Global")> _
    Class GlobalObject


        '* VBMigration mirror function App
        <VB6.VB6Translate("App6", VB6.VB6WarningID.None)>
        Public Shared ReadOnly Property App() As Global.VBLibrary.VB6App
            Get
                ' Every getter in GlobalObject returns Nothing; here the attribute pairs App with
                ' "App6" and no warning.
                Return Nothing
            End Get
        End Property

        '* VBMigration mirror function Clipboard
        <VB6.VB6Translate("Clipboard6", VB6.VB6WarningID.None)>
        Public Shared ReadOnly Property Clipboard() As VB6.VB6Clipboard
            Get
                Return Nothing
            End Get
        End Property

        '* VBMigration mirror function DBEngine
        <VB6.VB6Translate("DBEngine6", VB6.VB6WarningID.None)>
        Public Shared ReadOnly Property DBEngine() As DAO.DAODBEngine
            Get
                ' DBEngine maps to "DBEngine6", and the next member uses the dotted form
                ' "DBEngine6.Errors", so Errors is mapped as a member path under that name.
                Return Nothing
            End Get
        End Property

        '* VBMigration mirror function DBEngine.Errors
        <VB6.VB6Translate("DBEngine6.Errors", VB6.VB6WarningID.None)>
        Public Shared ReadOnly Property Errors() As VB6.DAOErrors
            Get
                ' Typed through the VB6 alias, which resolves to the same VBLibrary namespace as
                ' DAO.
                Return Nothing
            End Get
        End Property

        '* VBMigration mirror function Debug
        Public Shared ReadOnly Property Debug() As VB6Debug
            Get
                ' Debug and Forms have no VB6Translate attribute, unlike their neighbours; Debug's
                ' type is the VB6Debug mirror declared in this class.
                Return Nothing
            End Get
        End Property

        '* VBMigration mirror function Forms
        Public Shared ReadOnly Property Forms() As VB6.VB6Forms
            Get
                ' Returns the VB6Forms type from VBLibrary, with no mapping attribute.
                Return Nothing
            End Get
        End Property

        '* VBMigration mirror function Licenses
        <VB6.VB6Translate("Licenses6", VB6.VB6WarningID.None)>
        Public Shared ReadOnly Property Licenses() As VB6.VB6Licenses
            Get
                ' Maps Licenses to "Licenses6" with no warning.
                Return Nothing
            End Get
        End Property

        '* VBMigration mirror function Printer
        <VB6.VB6Translate("Printer6", VB6.VB6WarningID.None)>
        Public Property Printer() As VB6.VB6Printer
            Get
                ' Printer is the only instance, read-write member of GlobalObject; its setter
                ' discards the value, and every other property here is Shared and ReadOnly.
                Return Nothing
            End Get
            Set(ByVal value As VB6.VB6Printer)
            End Set
        End Property

        '* VBMigration mirror function Printers
        <VB6.VB6Translate("Printers6", VB6.VB6WarningID.None)>
        Public Shared ReadOnly Property Printers() As VB6.VB6Printers
            Get
                ' Maps Printers to "Printers6" with no warning.
                Return Nothing
            End Get
        End Property

        '* VBMigration mirror function Screen
        <VB6.VB6Translate("Screen6", VB6.VB6WarningID.None)>
        Public Shared ReadOnly Property Screen() As VB6.VB6Screen
            Get
                ' Maps Screen to "Screen6" with no warning.
                Return Nothing
            End Get
        End Property

        '* VBMigration mirror function Load
        <VB6.VB6Translate("Load6", VB6.VB6WarningID.None)>
        Public Shared Sub Load(ByVal obj As Object)
        End Sub

        '* VBMigration mirror function LoadPicture
        <VB6.VB6Translate("LoadPicture6", VB6.VB6WarningID.LoadPictureMayNotWork)>
        Public Shared Function LoadPicture(Optional ByVal FileName As String = "", Optional ByVal Size As Integer = 0, Optional ByVal ColorDepth As Integer = 0, Optional ByVal X As Single = 0, Optional ByVal Y As Single = 0) As Mirror_stdole.StdPicture
            ' The optional parameters default to an empty string and zeros, so the signature
            ' accepts a call with no arguments. This is one of the few members whose warning ID is
            ' not None; SavePicture is another, and it also sets SuppressDefaultMemberConversion
            ' to "0".
            Return Nothing
        End Function

        '* VBMigration mirror function LoadResData
        <VB6.VB6Translate("LoadResData6", VB6.VB6WarningID.None)>
        Public Shared Function LoadResData(ByVal index As Object, ByVal resType As Integer) As Object
            ' Takes an Object index together with an Integer resource type.
            Return Nothing
        End Function

        '* VBMigration mirror function LoadResPicture
        <VB6.VB6Translate("LoadResPicture6", VB6.VB6WarningID.None)>
        Public Shared Function LoadResPicture(ByVal id As Object, ByVal resType As Integer) As Mirror_stdole.StdPicture
            ' Returns the StdPicture type from Mirror_stdole, the same type LoadPicture uses.
            Return Nothing
        End Function

        '* VBMigration mirror function LoadResString
        <VB6.VB6Translate("LoadResString6", VB6.VB6WarningID.None)>
        Public Shared Function LoadResString(ByVal id As Integer) As String
            ' Takes an Integer id, unlike the Object index used by LoadResData.
            Return Nothing
        End Function

        '* VBMigration mirror function OpenDatabase
        <VB6.VB6Translate("DBEngine6.OpenDatabase", VB6.VB6WarningID.None)>
        Public Shared Function OpenDatabase(ByVal name As String, Optional ByVal options As Object = Nothing, Optional ByVal [readOnly] As Object = Nothing, Optional ByVal connect As String = Nothing) As Object
            ' OpenDatabase and RepairDatabase are global members, but their attributes map them to
            ' "DBEngine6.OpenDatabase" and "DBEngine6.RepairDatabase".
            Return Nothing
        End Function

        '* VBMigration mirror function RepairDatabase
        <VB6.VB6Translate("DBEngine6.RepairDatabase", VB6.VB6WarningID.None)>
        Public Shared Sub RepairDatabase(ByVal name As String)
        End Sub

        '* VBMigration mirror function SavePicture
        <VB6.VB6Translate("SavePicture6", VB6.VB6WarningID.SavePictureMayNotWork, SuppressDefaultMemberConversion:="0")>
        Public Shared Sub SavePicture(ByVal Picture As Mirror_stdole.StdPicture, ByVal FileName As String)
        End Sub

        '* VBMigration mirror function Unload
        <VB6.VB6Translate("Unload6", VB6.VB6WarningID.None)>
        Public Shared Sub Unload(ByVal obj As Object)
        End Sub
    End Class

    '* VBMigration mirror for Debug object
    <Global.VBLibrary.VB6Object("VB.Debug")>
    Class VB6Debug
        ''' <summary>
        ''' Assert has no attribute. Print and PrintLine map to "Write" and "WriteLine", are
        ''' annotated with GraphicMethod set to True, and take any number of strings through
        ''' ParamArray.
        ''' </summary>
        Public Sub Assert(ByVal expression As Boolean)
        End Sub

        '* VBMigration mirror function Write
        <VB6.VB6Translate("Write", VB6.VB6WarningID.None)> <VB6.VB6Annotation(GraphicMethod:=True)>
        Public Sub Print(ByVal ParamArray args() As String)
        End Sub

        '* VBMigration mirror function WriteLine
        <VB6.VB6Translate("WriteLine", VB6.VB6WarningID.None)> <VB6.VB6Annotation(GraphicMethod:=True)>
        Public Sub PrintLine(ByVal ParamArray args() As String)
        End Sub
    End Class

    '* VBMigration mirror for Control object
    <Global.VBLibrary.VB6Object("VB.Control")>
    <VB6.VB6Translate("Object", VB6.VB6WarningID.None)>
    Class Control
    End Class

    '* VBMigration mirror for Form object
    <Global.VBLibrary.VB6Object("VB.Form")>
    <VB6.VB6Translate("VB6Form", VB6.VB6WarningID.None)>
    Class Form
    End Class

    '* VBMigration mirror for MDIForm object
    <Global.VBLibrary.VB6Object("VB.MDIForm")>
    <VB6.VB6Translate("VB6MdiForm", VB6.VB6WarningID.None)>
    Class MDIForm
    End Class
End Class
End Namespace
