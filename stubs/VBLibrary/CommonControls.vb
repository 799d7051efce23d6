' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' The classes that replace the ActiveX controls (MSComctlLib, MSComCtl2 and others) and their item
' objects and collections, made as Controls.vb makes the intrinsic ones. ListView, Toolbar, StatusBar
' and ImageList are small hosts of a companion WinForms control that the engine's designer code
' creates and links (ListView, ToolStrip, StatusStrip, ImageList properties).
Option Strict On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports VBLibrary.MSComctlLib

Namespace VBLibrary

    ''' <summary>Base of the 1-based collections of the common controls, indexed by number or key.</summary>
    Public Class VB6Collection(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly _items As New List(Of T)
        Private ReadOnly _keys As New List(Of String)

        Friend Function AddItem(item As T, key As Object, index As Object) As T
            Dim i As Integer = If(index Is Nothing, _items.Count, CInt(index) - 1)
            _items.Insert(i, item)
            ' Keys are stored as given, so a repeated key is accepted, whereas MSComctlLib raises
            ' an error when a key is not unique. The Index property of the items is never set here
            ' or by any Add, so it stays 0. In MSComctlLib an item's Index gives its 1-based
            ' position in the collection.
            _keys.Insert(i, If(key Is Nothing, Nothing, CStr(key)))
            Return item
        End Function

        Private Function IndexOf(index As Object) As Integer
            ' A key that is not in the list gives -1, so Item and Remove throw
            ' ArgumentOutOfRangeException from List(Of T), where MSComctlLib raises its
            ' element-not-found run-time error.
            Return If(TypeOf index Is String, _keys.IndexOf(CStr(index)), CInt(index) - 1)
        End Function

        Default Public ReadOnly Property Item(Index As Object) As T
            Get
                Return _items(IndexOf(Index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Sub Clear()
            _items.Clear()
            _keys.Clear()
        End Sub

        Public Sub Remove(Index As Object)
            Dim i As Integer = IndexOf(Index)
            _items.RemoveAt(i)
            _keys.RemoveAt(i)
        End Sub

        <DispId(-4)>
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ' MSComctlLib.
    <VB6Object("MSComctlLib.ListView", IgnoreMembers:=Ignored & "|NumItems|ColumnHeader\(\d+\)\..*", TranslateMembers:=Common)>
    Public Class VB6ListView
        Inherits Control

        Public Shadows Event Click() : Public Event DblClick() : Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Event ItemClick(ByVal Item As VB6ListItem) : Public Event ItemCheck(ByVal Item As VB6ListItem) : Public Event ColumnClick(ByVal ColumnHeader As VB6ColumnHeader)
        Public Event BeforeLabelEdit(ByRef Cancel As Short) : Public Event AfterLabelEdit(ByRef Cancel As Short, ByRef NewString As String)
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        ''' <summary>The WinForms list that shows the items.</summary>
        Public Property ListView As System.Windows.Forms.ListView
        Public ReadOnly Property ListItems As New VB6ListItems
        Public ReadOnly Property ColumnHeaders As New VB6ColumnHeaders
        Public Property SelectedItem As VB6ListItem
        Public Property View As ListViewConstants
        Public Property Arrange As ListArrangeConstants
        Public Property LabelEdit As ListLabelEditConstants
        Public Property BorderStyle As BorderStyleConstants
        Public Property Sorted As Boolean
        Public Property SortKey As Short
        Public Property SortOrder As ListSortOrderConstants
        Public Property MultiSelect As Boolean
        Public Property HideColumnHeaders As Boolean
        Public Property Checkboxes As Boolean
        Public Property FullRowSelect As Boolean
        Public Property GridLines As Boolean
        Public Property Icons As VB6ImageList
        Public Property SmallIcons As VB6ImageList
        Public Property ColHdrIcons As VB6ImageList
    End Class

    <VB6Object("MSComctlLib.TreeView", IgnoreMembers:=Ignored & "|SingleSel", TranslateMembers:=Common, TranslateProperties:="Checkboxes=CheckBoxes,Scroll=Scrollable")>
    Public Class VB6TreeView
        Inherits TreeView

        Public Shadows Event Click() : Public Event DblClick() : Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Event NodeClick(ByVal Node As VB6Node) : Public Event NodeCheck(ByVal Node As VB6Node) : Public Event Expand(ByVal Node As VB6Node) : Public Event Collapse(ByVal Node As VB6Node)
        Public Shadows Event BeforeLabelEdit(ByRef Cancel As Short) : Public Shadows Event AfterLabelEdit(ByRef Cancel As Short, ByRef NewString As String)
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        Public Shadows ReadOnly Property Nodes As New VB6Nodes
        Public Property SelectedItem As VB6Node
        Public Property DropHighlight As VB6Node
        Public Property Style As TreeStyleConstants = TreeStyleConstants.tvwTreelinesPlusMinusPictureText
        Public Property LineStyle As TreeLineStyleConstants
        Public Shadows Property LabelEdit As LabelEditConstants
        Public Property Indentation As Single
        Public Shadows Property ImageList As VB6ImageList
    End Class

    <VB6Object("MSComctlLib.ImageList", IgnoreMembers:="Left|Top|Images\..*")>
    Public Class VB6ImageList
        Inherits Component

        ''' <summary>The WinForms image list that holds the images.</summary>
        Public Property ImageList As System.Windows.Forms.ImageList
        Public ReadOnly Property ListImages As New VB6ListImages
        Public Property ImageWidth As Short
        Public Property ImageHeight As Short
        Public Property BackColor As Color
        Public Property MaskColor As Color
        Public Property UseMaskColor As Boolean = True
    End Class

    <VB6Object("MSComctlLib.Toolbar", IgnoreMembers:=Ignored & "|Buttons\..*", TranslateMembers:="Align=Dock", TranslateProperties:="Align=Dock")>
    Public Class VB6Toolbar
        Inherits Control

        Public Shadows Event Click() : Public Event DblClick() : Public Event Change()
        Public Event ButtonClick(ByVal Button As VB6Button) : Public Event ButtonDropDown(ByVal Button As VB6Button)
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        ''' <summary>The WinForms tool strip that shows the buttons.</summary>
        Public Property ToolStrip As ToolStrip
        Public ReadOnly Property Buttons As New VB6Buttons
        Public Property ButtonWidth As Single
        Public Property ButtonHeight As Single
        Public Property Style As ToolbarStyleConstants
        Public Property TextAlignment As ToolbarTextAlignConstants
        Public Property BorderStyle As BorderStyleConstants
        Public Property AllowCustomize As Boolean = True
        Public Property ImageList As VB6ImageList
        Public Property DisabledImageList As VB6ImageList
        Public Property HotImageList As VB6ImageList
    End Class

    <VB6Object("MSComctlLib.StatusBar", DefaultMember:="SimpleText", IgnoreMembers:=Ignored & "|Panels\..*", TranslateMembers:="Align=Dock", TranslateProperties:="Align=Dock")>
    Public Class VB6StatusBar
        Inherits Control

        Public Shadows Event Click() : Public Event DblClick() : Public Event PanelClick(ByVal Panel As VB6Panel) : Public Event PanelDblClick(ByVal Panel As VB6Panel)
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        ''' <summary>The WinForms status strip that shows the panels.</summary>
        Public Property StatusStrip As StatusStrip
        Public ReadOnly Property Panels As New VB6Panels
        Public Property Style As SbarStyleConstants
        Public Property SimpleText As String = ""
    End Class

    <VB6Object("MSComctlLib.TabStrip", IgnoreMembers:=Ignored & "|Tabs\..*", TranslateMembers:=Common & ",MultiRow=Multiline,HotTracking=HotTrack,Placement=Alignment,Style=Appearance",
        TranslateProperties:="MultiRow=Multiline,HotTracking=HotTrack,Placement=Alignment,Style=Appearance")>
    Public Class VB6TabStrip
        Inherits TabControl

        Public Shadows Event Click() : Public Event BeforeClick(ByRef Cancel As Short)
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        Public ReadOnly Property Tabs As New VB6Tabs
        Public Property SelectedItem As VB6Tab
        Public Property TabWidthStyle As TabWidthStyleConstants
        Public Property TabFixedWidth As Single
        Public Property TabFixedHeight As Single
        Public Property TabMinWidth As Single
        Public Property Separators As Boolean
        Public Shadows Property ImageList As VB6ImageList
    End Class

    <VB6Object("MSComctlLib.ProgressBar", DefaultMember:="Value", IgnoreMembers:=Ignored & "|BorderStyle", TranslateMembers:="Min=Minimum,Max=Maximum", TranslateProperties:="Min=Minimum,Max=Maximum")>
    Public Class VB6ProgressBar
        Inherits ProgressBar

        Public Shadows Event Click() : Public Event DblClick()

        Public Property Scrolling As ScrollingConstants
        Public Property Orientation As OrientationConstants
    End Class

    <VB6Object("MSComctlLib.Slider", DefaultMember:="Value", IgnoreMembers:=Ignored & "|BorderStyle", TranslateMembers:=Common & ",Min=Minimum,Max=Maximum", TranslateProperties:="Min=Minimum,Max=Maximum")>
    Public Class VB6Slider
        Inherits TrackBar

        Public Event Change() : Public Shadows Event Scroll() : Public Shadows Event Click() : Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        Public Shadows Property TickStyle As TickStyleConstants
        Public Property TextPosition As TextPositionConstants
        Public Property SelectRange As Boolean
        Public Property SelStart As Integer
        Public Property SelLength As Integer
    End Class

    ' MSComctlLib items and collections.
    <VB6Object("MSComctlLib.ListItem", DefaultMember:="Text")>
    Public Class VB6ListItem
        Private ReadOnly _subItems As New Dictionary(Of Integer, String)

        Public Property Text As String = ""
        Public Property Key As String = ""
        Public Property Tag As Object
        Public Property Index As Integer
        Public Property Icon As Object
        Public Property SmallIcon As Object
        Public Property Selected As Boolean
        Public Property Checked As Boolean
        Public Property Bold As Boolean
        Public Property ForeColor As Color

        Public Property SubItems(Index As Short) As String
            Get
                ' Any Index is accepted, and an index never set reads as "". MSComctlLib raises an
                ' error for an index outside 1 to one less than the number of column headers.
                Return If(_subItems.ContainsKey(Index), _subItems(Index), "")
            End Get
            Set(value As String)
                _subItems(Index) = value
            End Set
        End Property
    End Class

    <VB6Object("MSComctlLib.ListItems", DefaultMember:="Item")>
    Public Class VB6ListItems
        Inherits VB6Collection(Of VB6ListItem)

        Public Function Add(Optional Index As Object = Nothing, Optional Key As Object = Nothing, Optional Text As Object = Nothing, Optional Icon As Object = Nothing, Optional SmallIcon As Object = Nothing) As VB6ListItem
            ' When Key or Text is omitted, CStr(Nothing) sets the property to Nothing rather than
            ' the "" it starts with. MSComctlLib gives "" for an item added without them, and the
            ' same holds for the other Add methods below.
            Return AddItem(New VB6ListItem With {.Key = CStr(Key), .Text = CStr(Text), .Icon = Icon, .SmallIcon = SmallIcon}, Key, Index)
        End Function
    End Class

    <VB6Object("MSComctlLib.ColumnHeader", DefaultMember:="Text")>
    Public Class VB6ColumnHeader
        Inherits ColumnHeader

        Public Property Key As String = ""
        Public Property Alignment As ListColumnAlignmentConstants
        Public Property Icon As Object
        Public Property SubItemIndex As Short
        Public Property Position As Short
    End Class

    <VB6Object("MSComctlLib.ColumnHeaders", DefaultMember:="Item")>
    Public Class VB6ColumnHeaders
        Inherits VB6Collection(Of VB6ColumnHeader)

        Public Function Add(Optional Index As Object = Nothing, Optional Key As Object = Nothing, Optional Text As Object = Nothing, Optional Width As Object = Nothing, Optional Alignment As Object = Nothing, Optional Icon As Object = Nothing) As VB6ColumnHeader
            ' Width and Alignment are taken but ignored, so the header keeps the WinForms
            ' ColumnHeader defaults; in MSComctlLib they set the new column's width and alignment.
            Return AddItem(New VB6ColumnHeader With {.Key = CStr(Key), .Text = CStr(Text), .Icon = Icon}, Key, Index)
        End Function
    End Class

    <VB6Object("MSComctlLib.Node", DefaultMember:="Text")>
    Public Class VB6Node
        Public Property Text As String = ""
        Public Property Key As String = ""
        Public Property Tag As Object
        Public Property Index As Integer
        Public Property Image As Object
        Public Property SelectedImage As Object
        Public Property Expanded As Boolean
        Public Property Checked As Boolean
        Public Property Selected As Boolean
        Public Property Bold As Boolean
        Public Property ForeColor As Color
        Public Property Parent As VB6Node
        Public Property Children As Short
        Public Property Sorted As Boolean
    End Class

    <VB6Object("MSComctlLib.Nodes", DefaultMember:="Item")>
    Public Class VB6Nodes
        Inherits VB6Collection(Of VB6Node)

        ''' <summary>A node placed by Relative and Relationship; only a child's Parent is recorded.</summary>
        Public Function Add(Optional Relative As Object = Nothing, Optional Relationship As Object = Nothing, Optional Key As Object = Nothing, Optional Text As Object = Nothing, Optional Image As Object = Nothing, Optional SelectedImage As Object = Nothing) As VB6Node
            ' Only the tvwChild relationship is read. The node is always appended at the end of
            ' the collection, and the parent's Children count is not raised, whereas MSComctlLib
            ' places the node by Relationship and counts it among the parent's Children.
            Dim parent As VB6Node = If(Relative IsNot Nothing AndAlso Relationship IsNot Nothing AndAlso CInt(Relationship) = TreeRelationshipConstants.tvwChild, Item(Relative), Nothing)
            Return AddItem(New VB6Node With {.Key = CStr(Key), .Text = CStr(Text), .Image = Image, .SelectedImage = SelectedImage, .Parent = parent}, Key, Nothing)
        End Function
    End Class

    <VB6Object("MSComctlLib.ListImage", DefaultMember:="Picture")>
    Public Class VB6ListImage
        Public Property Key As String = ""
        Public Property Tag As Object
        Public Property Index As Integer
        Public Property Picture As Image
    End Class

    <VB6Object("MSComctlLib.ListImages", DefaultMember:="Item")>
    Public Class VB6ListImages
        Inherits VB6Collection(Of VB6ListImage)

        Public Function Add(Optional Index As Object = Nothing, Optional Key As Object = Nothing, Optional Picture As Object = Nothing) As VB6ListImage
            Return AddItem(New VB6ListImage With {.Key = CStr(Key), .Picture = TryCast(Picture, Image)}, Key, Index)
        End Function
    End Class

    <VB6Object("MSComctlLib.Panel", DefaultMember:="Text", TranslateMembers:="Picture=Image")>
    Public Class VB6Panel
        Inherits ToolStripStatusLabel

        Public Property Key As String = ""
        Public Property Index As Integer
        Public Property Style As PanelStyleConstants
        Public Shadows Property Alignment As PanelAlignmentConstants
        Public Shadows Property AutoSize As PanelAutoSizeConstants
        Public Property Bevel As PanelBevelConstants = PanelBevelConstants.sbrInset
        Public Property MinWidth As Single
    End Class

    <VB6Object("MSComctlLib.Panels", DefaultMember:="Item")>
    Public Class VB6Panels
        Inherits VB6Collection(Of VB6Panel)

        Public Function Add(Optional Index As Object = Nothing, Optional Key As Object = Nothing, Optional Text As Object = Nothing, Optional Style As Object = Nothing, Optional Picture As Object = Nothing) As VB6Panel
            ' The Style argument is ignored, so the panel's Style stays at its default, while in
            ' MSComctlLib it sets the new panel's Style.
            Return AddItem(New VB6Panel With {.Key = CStr(Key), .Text = CStr(Text), .Image = TryCast(Picture, Image)}, Key, Index)
        End Function
    End Class

    <VB6Object("MSComctlLib.Button", TranslateMembers:="Caption=Text")>
    Public Class VB6Button
        Inherits ToolStripButton

        Public Property Key As String = ""
        Public Property Index As Integer
        Public Property Style As ButtonStyleConstants
        Public Property Value As ValueConstants
        Public Property MixedState As Boolean
        Public Property Description As String = ""
        Public Shadows Property Image As Object
    End Class

    <VB6Object("MSComctlLib.Buttons", DefaultMember:="Item")>
    Public Class VB6Buttons
        Inherits VB6Collection(Of VB6Button)

        Public Function Add(Optional Index As Object = Nothing, Optional Key As Object = Nothing, Optional Caption As Object = Nothing, Optional Style As Object = Nothing, Optional Image As Object = Nothing) As VB6Button
            ' The Style argument is ignored, so the button's Style stays at its default, while in
            ' MSComctlLib it sets the new button's Style.
            Return AddItem(New VB6Button With {.Key = CStr(Key), .Text = CStr(Caption), .Image = Image}, Key, Index)
        End Function
    End Class

    <VB6Object("MSComctlLib.Tab", TranslateMembers:="Caption=Text")>
    Public Class VB6Tab
        Inherits TabPage

        Public Property Key As String = ""
        Public Property Index As Integer
        Public Property Image As Object
        Public Property Selected As Boolean
    End Class

    <VB6Object("MSComctlLib.Tabs", DefaultMember:="Item")>
    Public Class VB6Tabs
        Inherits VB6Collection(Of VB6Tab)

        Public Function Add(Optional Index As Object = Nothing, Optional Key As Object = Nothing, Optional Caption As Object = Nothing, Optional Image As Object = Nothing) As VB6Tab
            Return AddItem(New VB6Tab With {.Key = CStr(Key), .Text = CStr(Caption), .Image = Image}, Key, Index)
        End Function
    End Class

    ' MSComCtl2.
    <VB6Object("MSComCtl2.UpDown", DefaultMember:="Value", IgnoreMembers:=Ignored)>
    Public Class VB6UpDown
        Inherits Control

        Public Event Change() : Public Event UpClick() : Public Event DownClick()

        Public Property Value As Integer
        Public Property Min As Integer
        Public Property Max As Integer = 10
        Public Property Increment As Integer = 1
        Public Property Wrap As Boolean
        Public Property Alignment As MSComCtl2.AlignmentConstants = MSComCtl2.AlignmentConstants.cc2AlignmentRight
        Public Property Orientation As MSComCtl2.OrientationConstants
        Public Property AutoBuddy As Boolean
        Public Property SyncBuddy As Boolean
        Public Property BuddyProperty As String = ""
        Public Property BuddyControl As Object
        ''' <summary>The buddy as the designer code sets it, by control.</summary>
        Public Property BuddyControl_ As Control
    End Class

    <VB6Object("MSComCtl2.MonthView", DefaultMember:="Value", IgnoreMembers:=Ignored & "|StartOfWeek|CurrentDate",
        TranslateMembers:=Common & ",SelStart=SelectionStart,SelEnd=SelectionEnd,MaxSelCount=MaxSelectionCount", TranslateProperties:="MaxSelCount=MaxSelectionCount")>
    Public Class VB6MonthView
        Inherits MonthCalendar

        Public Shadows Event Click() : Public Shadows Event DblClick() : Public Shadows Event GotFocus() : Public Shadows Event LostFocus()
        Public Event DateClick(ByVal DateClicked As Date) : Public Event DateDblClick(ByVal DateDblClicked As Date) : Public Event SelChange(ByVal StartDate As Date, ByVal EndDate As Date, ByRef Cancel As Boolean)
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        Public Property StartOfWeek As MSComCtl2.DayConstants = MSComCtl2.DayConstants.mvwSunday
        Public Property MultiSelect As Boolean
        Public Property MonthRows As Short = 1
        Public Property MonthColumns As Short = 1

        Public Property Value As Date
            Get
                Return SelectionStart
            End Get
            Set(value As Date)
                SetDate(value)
            End Set
        End Property
    End Class

    <VB6Object("MSComCtl2.DTPicker", DefaultMember:="Value", IgnoreMembers:=Ignored & "|CurrentDate",
        TranslateMembers:=Common & ",CheckBox=ShowCheckBox,UpDown=ShowUpDown,CalendarBackColor=CalendarMonthBackground",
        TranslateProperties:="CheckBox=ShowCheckBox,UpDown=ShowUpDown,CalendarBackColor=CalendarMonthBackground")>
    Public Class VB6DTPicker
        Inherits DateTimePicker

        Public Event Change() : Public Shadows Event Click() : Public Event DblClick() : Public Shadows Event CloseUp() : Public Shadows Event DropDown()
        Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        Public Shadows Property Format As MSComCtl2.FormatConstants
    End Class

    <VB6Object("MSComCtl2.Animation", IgnoreMembers:=Ignored)>
    Public Class VB6Animation
        Inherits Control

        Public Shadows Event Click() : Public Event DblClick()

        Public Property AutoPlay As Boolean
        Public Property Center As Boolean
        Public Property BackStyle As MSComCtl2.BackStyleConstants
    End Class

    <VB6Object("MSComCtl2.FlatScrollBar", DefaultMember:="Value", IgnoreMembers:=Ignored)>
    Public Class VB6FlatScrollBar
        Inherits Control

        Public Event Change() : Public Event Scroll()

        Public Property Value As Integer
        Public Property Min As Integer
        Public Property Max As Integer = 32767
        Public Property SmallChange As Integer = 1
        Public Property LargeChange As Integer = 1
        Public Property Orientation As MSComCtl2.OrientationConstants
    End Class

    ' Other ActiveX controls.
    <VB6Object("MSMask.MaskEdBox", DefaultMember:="Text", IgnoreMembers:=Ignored,
        TranslateMembers:=Common & ",SelStart=SelectionStart,SelLength=SelectionLength,SelText=SelectedText")>
    Public Class VB6MaskEdBox
        Inherits MaskedTextBox

        Public Event Change() : Public Event ValidationError(ByRef InvalidText As String, ByRef StartPosition As Short)
        Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler

        Public Property PromptInclude As Boolean = True
        Public Property AllowPrompt As Boolean
        Public Property AutoTab As Boolean
        Public Property ClipText As String = ""
        Public Shadows Property Format As String = ""
    End Class

    <VB6Object("RichTextLib.RichTextBox", DefaultMember:="Text", IgnoreMembers:=Ignored,
        TranslateMembers:=Common & ",SelStart=SelectionStart,SelLength=SelectionLength,SelText=SelectedText,SelRTF=SelectedRtf,TextRTF=Rtf,Locked=ReadOnly,SelColor=SelectionColor",
        TranslateProperties:="MultiLine=Multiline,TextRTF=Rtf,Locked=ReadOnly")>
    Public Class VB6RichTextBox
        Inherits RichTextBox

        Public Event Change() : Public Event SelChange() : Public Shadows Event Click() : Public Event DblClick()
        Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler

        Public Property FileName As String = ""
    End Class

    <VB6Object("Threed.SSPanel", DefaultMember:="Text", IgnoreMembers:=Ignored, TranslateMembers:="Caption=Text", TranslateProperties:="Caption=Text")>
    Public Class VB6SSPanel
        Inherits Panel

        Public Shadows Event Click() : Public Event DblClick()

        Public Property Alignment As Short
    End Class

    <VB6Object("TabDlg.SSTab", IgnoreMembers:=Ignored & "|Tabs|Style|TabOrientation|TabMaxWidth|WordWrap|ShowFocusRect|Tab(Caption)?\(.*",
        TranslateMembers:="Tab=SelectedIndex,Caption=Text", TranslateProperties:="Tab=SelectedIndex")>
    Public Class VB6SSTab
        Inherits TabControl

        Public Shadows Event Click(ByRef PreviousTab As Short) : Public Shadows Event DblClick()

        Public Property TabsPerRow As Short
        ''' <summary>The tab that was current before the last change, for the Click event.</summary>
        Friend Property PreviousTab As Short
        Public Property TabHeight As Single

        Public Property TabCaption(Index As Short) As String
            Get
                Return TabPages(Index).Text
            End Get
            Set(value As String)
                TabPages(Index).Text = value
            End Set
        End Property

        ''' <summary>The control that holds a tab page.</summary>
        Public Shared Function GetTabPageParent(page As TabPage) As Control
            Return page.Parent
        End Function
    End Class

    <VB6Object("MSFlexGridLib.MSFlexGrid", IgnoreMembers:=Ignored)>
    Public Class VB6MSFlexGrid
        Inherits DataGridView

        Public Shadows Event Click() : Public Event DblClick() : Public Event EnterCell() : Public Event LeaveCell() : Public Event RowColChange() : Public Event SelChange()

        ''' <summary>
        ''' Rows and Cols only store numbers and add no DataGridView rows or columns. TextMatrix
        ''' therefore finds a cell only where the grid was filled some other way, whereas setting
        ''' them in MSFlexGrid resizes the grid.
        ''' </summary>
        Public Shadows Property Rows As Integer
        Public Property Cols As Integer
        Public Property FixedRows As Integer = 1
        Public Property FixedCols As Integer = 1
        Public Property Row As Integer
        Public Property Col As Integer
        Public Shadows Property Text As String = ""

        Public Property TextMatrix(Row As Integer, Col As Integer) As String
            Get
                ' An empty cell reads as Nothing through CStr, where MSFlexGrid gives an empty
                ' string. A row or column outside the DataGridView throws
                ' ArgumentOutOfRangeException.
                Return CStr(Me(Col, Row).Value)
            End Get
            Set(value As String)
                Me(Col, Row).Value = value
            End Set
        End Property
    End Class

    <VB6Object("MSCommLib.MSComm", IgnoreMembers:="Left|Top")>
    Public Class VB6MSComm
        Inherits Component

        Public Event OnComm()

        Public Property CommPort As Short = 1
        Public Property Settings As String = "9600,n,8,1"
        Public Property PortOpen As Boolean
        Public Property Input As Object
        Public Property Output As Object
        Public Property InputLen As Short
        Public Property RThreshold As Short
        Public Property CommEvent As Short
    End Class

End Namespace
