' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' The classes that replace VB6 forms, controls and their item objects. Each sits on the WinForms type
' whose members the engine walks, and carries the VB6 name it replaces as a <VB6Object> tag.
Option Strict On

Imports System.ComponentModel

Namespace VBLibrary

    ' Forms and user controls. VB6Form must inherit Form directly: the engine takes the fourth base
    ' type of the "VB.Form" class as the common control type.
    <VB6Object("VB.Form")> Public Class VB6Form : Inherits Form : End Class
    <VB6Object("VB.MDIForm")> Public Class VB6MdiForm : Inherits VB6Form : End Class
    <VB6Object("VB.UserControl")> Public Class VB6UserControl : Inherits UserControl : End Class
    <VB6Object("VB.PropertyPage")> Public Class VB6PropertyPage : Inherits UserControl : End Class
    <VB6Object("VB.UserDocument")> Public Class VB6UserDocument : Inherits UserControl : End Class

    ' Menus are tool strip items, not controls.
    Public Class VB6MainMenu : Inherits MenuStrip : End Class
    <VB6Object("VB.Menu")> Public Class VB6Menu : Inherits ToolStripMenuItem : End Class

    ' Intrinsic VB6 controls.
    <VB6Object("VB.TextBox")> Public Class VB6TextBox : Inherits TextBox : End Class
    <VB6Object("VB.Label")> Public Class VB6Label : Inherits Label : End Class
    <VB6Object("VB.CommandButton")> Public Class VB6CommandButton : Inherits Button : End Class
    <VB6Object("VB.CheckBox")> Public Class VB6CheckBox : Inherits CheckBox : End Class
    <VB6Object("VB.OptionButton")> Public Class VB6OptionButton : Inherits RadioButton : End Class
    <VB6Object("VB.Frame")> Public Class VB6Frame : Inherits GroupBox : End Class
    <VB6Object("VB.ListBox")> Public Class VB6ListBox : Inherits ListBox : End Class
    ''' <summary>A VB6 ListBox with Style = 1; the engine picks it by name from VB6ListBox.</summary>
    Public Class VB6CheckedListBox : Inherits CheckedListBox : End Class
    <VB6Object("VB.ComboBox")> Public Class VB6ComboBox : Inherits ComboBox : End Class
    <VB6Object("VB.PictureBox")> Public Class VB6PictureBox : Inherits PictureBox : End Class
    <VB6Object("VB.Image")> Public Class VB6Image : Inherits PictureBox : End Class
    <VB6Object("VB.HScrollBar")> Public Class VB6HScrollBar : Inherits HScrollBar : End Class
    <VB6Object("VB.VScrollBar")> Public Class VB6VScrollBar : Inherits VScrollBar : End Class
    <VB6Object("VB.Line")> Public Class VB6Line : Inherits Control : End Class
    <VB6Object("VB.Shape")> Public Class VB6Shape : Inherits Control : End Class
    <VB6Object("VB.Timer")> Public Class VB6Timer : Inherits Timer : End Class
    ''' <summary>Stands in for a control of no known type.</summary>
    Public Class VB6Placeholder : Inherits Control : End Class

    ' MSComctlLib. ListView, Toolbar and StatusBar are small hosts whose companion WinForms
    ' control (named "..._Control" by the engine) shows the content.
    <VB6Object("MSComctlLib.ListView")> Public Class VB6ListView : Inherits Control : End Class
    <VB6Object("MSComctlLib.Toolbar")> Public Class VB6Toolbar : Inherits Control : End Class
    <VB6Object("MSComctlLib.StatusBar")> Public Class VB6StatusBar : Inherits Control : End Class
    <VB6Object("MSComctlLib.ImageList")> Public Class VB6ImageList : Inherits Component : End Class
    <VB6Object("MSComctlLib.TreeView")> Public Class VB6TreeView : Inherits TreeView : End Class
    <VB6Object("MSComctlLib.TabStrip")> Public Class VB6TabStrip : Inherits TabControl : End Class
    <VB6Object("MSComctlLib.ProgressBar")> Public Class VB6ProgressBar : Inherits ProgressBar : End Class
    <VB6Object("MSComctlLib.Slider")> Public Class VB6Slider : Inherits TrackBar : End Class
    <VB6Object("MSComctlLib.Button")> Public Class VB6Button : Inherits ToolStripButton : End Class
    <VB6Object("MSComctlLib.Buttons")> Public Class VB6Buttons : End Class
    <VB6Object("MSComctlLib.Panel")> Public Class VB6Panel : Inherits ToolStripStatusLabel : End Class
    <VB6Object("MSComctlLib.Panels")> Public Class VB6Panels : End Class
    <VB6Object("MSComctlLib.Tab")> Public Class VB6Tab : Inherits TabPage : End Class
    <VB6Object("MSComctlLib.Tabs")> Public Class VB6Tabs : End Class
    <VB6Object("MSComctlLib.ColumnHeader")> Public Class VB6ColumnHeader : Inherits ColumnHeader : End Class
    <VB6Object("MSComctlLib.ColumnHeaders")> Public Class VB6ColumnHeaders : End Class
    <VB6Object("MSComctlLib.ListImage")> Public Class VB6ListImage : End Class
    <VB6Object("MSComctlLib.ListImages")> Public Class VB6ListImages : End Class
    <VB6Object("MSComctlLib.ListItem")> Public Class VB6ListItem : End Class
    <VB6Object("MSComctlLib.ListItems")> Public Class VB6ListItems : End Class
    <VB6Object("MSComctlLib.Node")> Public Class VB6Node : End Class
    <VB6Object("MSComctlLib.Nodes")> Public Class VB6Nodes : End Class

    ' MSComCtl2.
    <VB6Object("MSComCtl2.UpDown")> Public Class VB6UpDown : Inherits Control : End Class
    <VB6Object("MSComCtl2.DTPicker")> Public Class VB6DTPicker : Inherits DateTimePicker : End Class
    <VB6Object("MSComCtl2.MonthView")> Public Class VB6MonthView : Inherits MonthCalendar : End Class
    <VB6Object("MSComCtl2.Animation")> Public Class VB6Animation : Inherits Control : End Class
    <VB6Object("MSComCtl2.FlatScrollBar")> Public Class VB6FlatScrollBar : Inherits Control : End Class

    ' Other ActiveX controls.
    <VB6Object("MSMask.MaskEdBox")> Public Class VB6MaskEdBox : Inherits MaskedTextBox : End Class
    <VB6Object("RichTextLib.RichTextBox")> Public Class VB6RichTextBox : Inherits RichTextBox : End Class
    <VB6Object("Threed.SSPanel")> Public Class VB6SSPanel : Inherits Panel : End Class
    <VB6Object("MSFlexGridLib.MSFlexGrid")> Public Class VB6MSFlexGrid : Inherits DataGridView : End Class
    <VB6Object("MSCommLib.MSComm")> Public Class VB6MSComm : Inherits Component : End Class

    <VB6Object("TabDlg.SSTab")>
    Public Class VB6SSTab
        Inherits TabControl

        ''' <summary>The control that holds a tab page.</summary>
        Public Shared Function GetTabPageParent(page As TabPage) As Control
            Return page.Parent
        End Function
    End Class

    ' VBScript regular expressions.
    <VB6Object("VBScript_RegExp_55.RegExp")> Public Class VB6RegExp : End Class
    <VB6Object("VBScript_RegExp_55.Match")> Public Class VB6Match : End Class
    <VB6Object("VBScript_RegExp_55.MatchCollection")> Public Class VB6MatchCollection : End Class
    <VB6Object("VBScript_RegExp_55.SubMatches")> Public Class VB6SubMatches : End Class

    ' VB6 global objects and OLE drag-and-drop data.
    <VB6Object("VB.App")> Public Class VB6App : End Class
    <VB6Object("VB.Clipboard")> Public Class VB6Clipboard : End Class
    <VB6Object("VB.Forms")> Public Class VB6Forms : End Class
    <VB6Object("VB.Licenses")> Public Class VB6Licenses : End Class
    <VB6Object("VB.Printer")> Public Class VB6Printer : End Class
    <VB6Object("VB.Printers")> Public Class VB6Printers : End Class
    <VB6Object("VB.Screen")> Public Class VB6Screen : End Class
    <VB6Object("VBRUN.DataObject")> Public Class VB6DataObject : End Class
    <VB6Object("VBRUN.DataObjectFiles")> Public Class VB6DataObjectFiles : End Class

    ' DAO objects returned by the engine's mirrors; untagged, so the DAO library itself still
    ' comes from its type library.
    Public Class DAODBEngine : End Class
    Public Class DAOErrors : End Class

End Namespace
