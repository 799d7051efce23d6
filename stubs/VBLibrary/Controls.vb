' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' The classes that replace VB6 forms, intrinsic controls and menus. Each sits on the WinForms type
' whose members the engine walks, and carries the VB6 name it replaces as a <VB6Object> tag. A VB6
' member that is a WinForms member under another name is mapped by the tag (TranslateMembers for
' code, TranslateProperties for .frm values); the others are declared here and only hold their value
' or forward to the WinForms member that holds it. Events keep VB6's signatures (arguments ByRef, as
' VB6 passes them): the engine binds an event procedure only to an event with the same parameters.
Option Strict On

Imports System.ComponentModel
Imports System.ComponentModel.DesignerSerializationVisibility
Imports VBLibrary.VBRUN

Namespace VBLibrary

    ' Event signatures shared by the controls.
    Public Delegate Sub VB6KeyEventHandler(ByRef KeyCode As Short, ByRef Shift As Short)
    Public Delegate Sub VB6KeyPressEventHandler(ByRef KeyAscii As Short)
    Public Delegate Sub VB6MouseEventHandler(ByRef Button As Short, ByRef Shift As Short, ByRef X As Single, ByRef Y As Single)
    Public Delegate Sub VB6CancelEventHandler(ByRef Cancel As Boolean)

    Friend Module VB6Tags
        ' .frm properties with no .NET counterpart; the designer code leaves them out.
        Public Const Ignored As String = "Appearance|DragIcon|DragMode|HelpContextID|MouseIcon|MousePointer|OLEDrag(Mode)?|OLEDropMode|RightToLeft|WhatsThisHelpID|Data(Field|Format|Member|Source)|Link(Item|Mode|Timeout|Topic)"
        ' VB6 names of WinForms members most controls share.
        Public Const Common As String = "SetFocus=Focus"
    End Module

    ' Forms and user controls. VB6Form must inherit Form directly: the engine takes the fourth base
    ' type of the "VB.Form" class as the common control type.
    <VB6Object("VB.Form", IgnoreMembers:=Ignored & "|ClipControls|HasDC|Palette(Mode)?|NegotiateMenus|WhatsThis(Button|Help)|FontTransparent",
        TranslateMembers:=Common & ",Caption=Text,MaxButton=MaximizeBox,MinButton=MinimizeBox,Picture=BackgroundImage",
        TranslateProperties:="MaxButton=MaximizeBox,MinButton=MinimizeBox,Picture=BackgroundImage")>
    Public Class VB6Form
        Inherits Form
        Implements IVB6ComponentContainer

        ''' <summary>
        ''' None of the VB6 events declared on this form or on the controls below is raised anywhere
        ''' in this stub, unlike VB6, where the runtime fires them. The one VB6 start-up hook that
        ''' runs is Form_Initialize_VB6, from the ObjectIsInitializing setter.
        ''' </summary>
        Public Shadows Event Load() : Public Event Initialize() : Public Event Terminate() : Public Shadows Event Activate()
        Public Shadows Event Deactivate() : Public Shadows Event Resize() : Public Shadows Event Paint()
        Public Event Unload(ByRef Cancel As Short) : Public Event QueryUnload(ByRef Cancel As Short, ByRef UnloadMode As Short)
        Public Shadows Event Click() : Public Event DblClick() : Public Shadows Event GotFocus() : Public Shadows Event LostFocus()
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        Private _initializing As Boolean
        ''' <summary>True while InitializeComponents runs; when it turns False, the VB6 events start and Initialize runs.</summary>
        Protected Property ObjectIsInitializing As Boolean
            Get
                Return _initializing
            End Get
            Set(value As Boolean)
                _initializing = value
                If SetInitializing(Me, value) Then Form_Initialize_VB6()
            End Set
        End Property

        ' The converted Form_Initialize and Form_Terminate override these; the clean-up code calls Terminate.
        Protected Overridable Sub Form_Initialize_VB6()
        End Sub

        Protected Overridable Sub Form_Terminate_VB6()
        End Sub

        ''' <summary>Shows the tool tips that the designer code sets.</summary>
        Protected ReadOnly Property ToolTip1 As New ToolTip()

        ''' <summary>Creates the controls; the designer code of each form overrides it.</summary>
        Protected Overridable Sub InitializeComponents()
        End Sub

        Public Shadows Property BorderStyle As FormBorderStyleConstants = FormBorderStyleConstants.vbSizable
        ''' <summary>
        ''' StartUpPosition, MousePointer and Moveable only hold their values here. Nothing places
        ''' the form, changes its cursor or stops it from being dragged, as VB6 does for these
        ''' properties.
        ''' </summary>
        Public Property StartUpPosition As StartUpPositionConstants
        Public Property MousePointer As MousePointerConstants
        Public Property Moveable As Boolean = True
        Public Property MDIChild As Boolean
        ' Drawing state of the graphic methods.
        Public Property AutoRedraw As Boolean
        Public Property ScaleMode As ScaleModeConstants = ScaleModeConstants.vbTwips
        Public Property ScaleLeft As Single
        Public Property ScaleTop As Single
        Private _scaleWidth, _scaleHeight As Single?

        ''' <summary>The client area in ScaleMode units, unless code sets it.</summary>
        Public Property ScaleWidth As Single
            Get
                Return If(_scaleWidth, ClientSize.Width * UnitToPixelRatio(ScaleMode, True))
            End Get
            Set(value As Single)
                ' Setting a scale dimension here only stores it and leaves ScaleMode as it was,
                ' unlike VB6, where setting ScaleWidth or ScaleHeight switches ScaleMode to
                ' vbUser.
                _scaleWidth = value
            End Set
        End Property

        Public Property ScaleHeight As Single
            Get
                Return If(_scaleHeight, ClientSize.Height * UnitToPixelRatio(ScaleMode, False))
            End Get
            Set(value As Single)
                _scaleHeight = value
            End Set
        End Property
        Public Property CurrentX As Single
        Public Property CurrentY As Single
        Public Property DrawWidth As Short = 1
        Public Property DrawStyle As DrawStyleConstants
        Public Property DrawMode As DrawModeConstants = DrawModeConstants.vbCopyPen
        Public Property FillColor As Color
        Public Property FillStyle As FillStyleConstants = FillStyleConstants.vbFSTransparent

        Public Shadows Sub Show(Optional Modal As FormShowConstants = FormShowConstants.vbModeless, Optional OwnerForm As Object = Nothing)
            If Modal = FormShowConstants.vbModal Then ShowDialog(TryCast(OwnerForm, IWin32Window)) Else MyBase.Show(TryCast(OwnerForm, IWin32Window))
        End Sub

        Public Sub PopupMenu(Menu As VB6Menu, Optional Flags As MenuControlConstants = 0, Optional X As Object = Nothing, Optional Y As Object = Nothing, Optional DefaultMenu As Object = Nothing)
            ' Flags, X, Y and DefaultMenu are ignored, and the menu always opens at the mouse
            ' pointer. VB6 instead places the menu at X and Y when they are given.
            Menu.DropDown.Show(Cursor.Position)
        End Sub

        Public Sub ZOrder(Optional Position As ZOrderConstants = ZOrderConstants.vbBringToFront)
            If Position = ZOrderConstants.vbBringToFront Then BringToFront() Else SendToBack()
        End Sub

        Public Sub Cls()
            ' Cls here only repaints the form and leaves CurrentX and CurrentY as they are, unlike
            ' VB6, where Cls resets both to 0. The picture box's Cls below behaves the same way.
            Invalidate()
        End Sub
    End Class

    <VB6Object("VB.MDIForm", IgnoreMembers:=Ignored, TranslateMembers:="Caption=Text,Picture=BackgroundImage", TranslateProperties:="Picture=BackgroundImage")>
    Public Class VB6MdiForm
        Inherits VB6Form

        Public Property AutoShowChildren As Boolean = True

        Public Sub Arrange(Arrangement As FormArrangeConstants)
            LayoutMdi(CType(Arrangement, MdiLayout))
        End Sub
    End Class

    <VB6Object("VB.UserControl")>
    Public Class VB6UserControl
        Inherits UserControl
        Implements IVB6ComponentContainer, IVB6Component, ISupportInitialize

        Public Event Initialize() : Public Event Terminate() : Public Event InitProperties() : Public Shadows Event Resize() : Public Shadows Event Paint()
        Public Event ReadProperties(PropBag As VB6PropertyBag) : Public Event WriteProperties(PropBag As VB6PropertyBag)

        Private _initializing As Boolean
        ''' <summary>True while InitializeComponents runs; when it turns False, the VB6 events start and Initialize runs.</summary>
        Protected Property ObjectIsInitializing As Boolean
            Get
                Return _initializing
            End Get
            Set(value As Boolean)
                _initializing = value
                If SetInitializing(Me, value) Then UserControl_Initialize_VB6()
            End Set
        End Property

        ' The converted UserControl_Initialize and _Terminate override these; the clean-up code calls Terminate.
        Protected Overridable Sub UserControl_Initialize_VB6()
        End Sub

        Protected Overridable Sub UserControl_Terminate_VB6()
        End Sub

        Public Property ScaleMode As ScaleModeConstants = ScaleModeConstants.vbTwips
        Public Property ScaleLeft As Single
        Public Property ScaleTop As Single
        Private _scaleWidth, _scaleHeight As Single?

        ''' <summary>The client area in ScaleMode units, unless code sets it.</summary>
        Public Property ScaleWidth As Single
            Get
                Return If(_scaleWidth, ClientSize.Width * UnitToPixelRatio(ScaleMode, True))
            End Get
            Set(value As Single)
                _scaleWidth = value
            End Set
        End Property

        Public Property ScaleHeight As Single
            Get
                Return If(_scaleHeight, ClientSize.Height * UnitToPixelRatio(ScaleMode, False))
            End Get
            Set(value As Single)
                _scaleHeight = value
            End Set
        End Property

        Protected Overridable Sub InitializeComponents()
        End Sub

        ' The designer code brackets its values with these; ObjectIsInitializing already covers that time.
        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>Tells the container that a property changed; no container keeps values here.</summary>
        Public Sub PropertyChanged(Optional PropertyName As String = "")
        End Sub

        ' The converted UserControl_InitProperties, _ReadProperties and _WriteProperties override these.
        Protected Overridable Sub UserControl_InitProperties()
        End Sub

        Protected Overridable Sub UserControl_ReadProperties(ByRef PropBag As Object)
        End Sub

        Protected Overridable Sub UserControl_WriteProperties(ByRef PropBag As Object)
        End Sub
    End Class

    ' Property pages and user documents are user controls with another VB6 name.
    <VB6Object("VB.PropertyPage")> Public Class VB6PropertyPage : Inherits VB6UserControl : End Class

    <VB6Object("VB.UserDocument")> Public Class VB6UserDocument : Inherits VB6UserControl : End Class

    ' Menus are tool strip items, not controls. The engine's parser gathers a form's top-level menus
    ' under one "VB.MainMenu" component.
    <VB6Object("VB.MainMenu")> Public Class VB6MainMenu : Inherits MenuStrip : End Class

    <VB6Object("VB.Menu", DefaultMember:="Text", IgnoreMembers:="HelpContextID|NegotiatePosition", TranslateMembers:="Caption=Text",
        TranslateProperties:="Caption=Text,Shortcut=ShortcutKeys")>
    Public Class VB6Menu
        Inherits ToolStripMenuItem

        Public Shadows Event Click()
        Public Property WindowList As Boolean
    End Class

    ' Intrinsic VB6 controls.
    <VB6Object("VB.TextBox", DefaultMember:="Text", IgnoreMembers:=Ignored,
        TranslateMembers:=Common & ",SelStart=SelectionStart,SelLength=SelectionLength,SelText=SelectedText,Locked=ReadOnly,Alignment=TextAlign",
        TranslateProperties:="MultiLine=Multiline,Locked=ReadOnly,Alignment=TextAlign")>
    Public Class VB6TextBox
        Inherits TextBox

        Public Event Change() : Public Shadows Event Click() : Public Event DblClick()
        Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        <DesignerSerializationVisibility(Hidden)> Public Property ToolTipText As String = ""
    End Class

    <VB6Object("VB.Label", DefaultMember:="Text", IgnoreMembers:=Ignored, TranslateMembers:="Caption=Text")>
    Public Class VB6Label
        Inherits Label

        Public Event Change() : Public Shadows Event Click() : Public Event DblClick()
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        <DesignerSerializationVisibility(Hidden)> Public Property ToolTipText As String = ""
        ''' <summary>
        ''' Alignment, BackStyle and WordWrap only hold their values and do not reach the inherited
        ''' Label, unlike VB6, where they change how the caption is aligned, wrapped and backed.
        ''' </summary>
        Public Property Alignment As AlignmentConstants
        Public Property BackStyle As BackFillStyleConstants = BackFillStyleConstants.vbOpaque
        Public Property WordWrap As Boolean
    End Class

    <VB6Object("VB.CommandButton", DefaultMember:="Value", IgnoreMembers:=Ignored & "|DisabledPicture|DownPicture",
        TranslateMembers:=Common & ",Caption=Text,Picture=Image", TranslateProperties:="Picture=Image")>
    Public Class VB6CommandButton
        Inherits Button

        Public Shadows Event Click() : Public Shadows Event GotFocus() : Public Shadows Event LostFocus()
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        <DesignerSerializationVisibility(Hidden)> Public Property ToolTipText As String = ""
        Private _value As Boolean
        ''' <summary>Setting it to True clicks the button; it is True while the click runs.</summary>
        Public Property Value As Boolean
            Get
                Return _value
            End Get
            Set(value As Boolean)
                _value = value
                ' OnClick raises the inherited WinForms Click, not the shadowing VB6 Click
                ' declared above. A handler bound to the VB6 event therefore does not run, unlike
                ' VB6, where setting Value to True fires Click.
                If value Then OnClick(EventArgs.Empty) : _value = False
            End Set
        End Property
        Public Property Style As ButtonConstants
        Public Property MaskColor As Color
        Public Property UseMaskColor As Boolean
    End Class

    <VB6Object("VB.CheckBox", DefaultMember:="Value", IgnoreMembers:=Ignored & "|DisabledPicture|DownPicture",
        TranslateMembers:=Common & ",Caption=Text,Picture=Image", TranslateProperties:="Picture=Image")>
    Public Class VB6CheckBox
        Inherits CheckBox

        Public Shadows Event Click() : Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        <DesignerSerializationVisibility(Hidden)> Public Property ToolTipText As String = ""
        Public Property Alignment As AlignmentConstants
        Public Property Style As ButtonConstants

        ''' <summary>The check state: unchecked, checked or grayed, as CheckState numbers them.</summary>
        Public Property Value As CheckBoxConstants
            Get
                Return CType(CheckState, CheckBoxConstants)
            End Get
            Set(value As CheckBoxConstants)
                CheckState = CType(value, CheckState)
            End Set
        End Property
    End Class

    <VB6Object("VB.OptionButton", DefaultMember:="Checked", IgnoreMembers:=Ignored & "|DisabledPicture|DownPicture",
        TranslateMembers:=Common & ",Caption=Text,Value=Checked,Picture=Image", TranslateProperties:="Caption=Text,Value=Checked,Picture=Image")>
    Public Class VB6OptionButton
        Inherits RadioButton

        Public Shadows Event Click() : Public Event DblClick() : Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        <DesignerSerializationVisibility(Hidden)> Public Property ToolTipText As String = ""
        Public Property Alignment As AlignmentConstants
        Public Property Style As ButtonConstants
    End Class

    <VB6Object("VB.Frame", DefaultMember:="Text", IgnoreMembers:=Ignored, TranslateMembers:="Caption=Text")>
    Public Class VB6Frame
        Inherits GroupBox
        Implements IVB6ComponentContainer

        Public Shadows Event Click() : Public Event DblClick()
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        <DesignerSerializationVisibility(Hidden)> Public Property ToolTipText As String = ""
    End Class

    ''' <summary>A Frame with BorderStyle = 0; the engine picks it by name from VB6Frame.</summary>
    Public Class VB6FrameNoBorder : Inherits VB6Frame : End Class

    ' ListBox and ComboBox: List, ItemData and NewIndex index the WinForms Items; the ItemData values
    ' are kept by item index.
    Friend Module VB6Lists
        ''' <summary>Adds the items of an ItemDataValues text (Regex-escaped, text and value alternating, CR-separated) with their ItemData.</summary>
        Friend Sub FillList(items As IList, itemData As Dictionary(Of Integer, Integer), value As String)
            Dim parts As String() = Text.RegularExpressions.Regex.Unescape(value).Split(ControlChars.Cr)
            For i As Integer = 0 To parts.Length - 2 Step 2
                itemData(items.Add(parts(i))) = Integer.Parse(parts(i + 1), Globalization.CultureInfo.InvariantCulture)
            Next
        End Sub
    End Module

    <VB6Object("VB.ListBox", DefaultMember:="Text", IgnoreMembers:=Ignored & "|List|ItemData", TranslateMembers:=Common & ",ListIndex=SelectedIndex")>
    Public Class VB6ListBox
        Inherits ListBox

        Public Shadows Event Click() : Public Event DblClick() : Public Event Scroll() : Public Event ItemCheck(ByRef Item As Short)
        Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        Private ReadOnly _itemData As New Dictionary(Of Integer, Integer)

        <DesignerSerializationVisibility(Hidden)> Public Property ToolTipText As String = ""
        Public Property Columns As Short
        Public Property MultiSelect As MultiSelectConstants
        Public Property Style As ListBoxConstants
        Private _itemDataValues As String
        ''' <summary>The .frm List and ItemData, as the engine writes them: text and value alternating, CR-separated; setting it fills the list.</summary>
        Public Property ItemDataValues As String
            Get
                Return _itemDataValues
            End Get
            Set(value As String)
                _itemDataValues = value
                FillList(Items, _itemData, value)
            End Set
        End Property
        Public Property NewIndex As Short = -1

        Public Sub AddItem(Item As String, Optional Index As Object = Nothing)
            If Index Is Nothing Then NewIndex = CShort(Items.Add(Item)) Else Items.Insert(CInt(Index), Item) : NewIndex = CShort(Index)
        End Sub

        Public Sub RemoveItem(Index As Short)
            ' Removing or inserting an item shifts Items but not the _itemData keys, so an item
            ' can read the ItemData of whichever item held its index before. In VB6, each ItemData
            ' value moves with its item. AddItem and RemoveItem on VB6ComboBox behave the same
            ' way.
            Items.RemoveAt(Index)
        End Sub

        Public Sub Clear()
            ' Clear empties Items but leaves _itemData as it was. A new item at an old index
            ' therefore reads the old ItemData instead of the 0 that VB6 gives after Clear.
            ' VB6ComboBox.Clear behaves the same way.
            Items.Clear()
        End Sub

        Public ReadOnly Property ListCount As Short
            Get
                Return CShort(Items.Count)
            End Get
        End Property

        Public ReadOnly Property SelCount As Short
            Get
                Return CShort(SelectedIndices.Count)
            End Get
        End Property

        Public Property List(Index As Short) As String
            Get
                Return CStr(Items(Index))
            End Get
            Set(value As String)
                Items(Index) = value
            End Set
        End Property

        Public Property ItemData(Index As Short) As Integer
            Get
                Return If(_itemData.ContainsKey(Index), _itemData(Index), 0)
            End Get
            Set(value As Integer)
                _itemData(Index) = value
            End Set
        End Property

        Public Property Selected(Index As Short) As Boolean
            Get
                Return GetSelected(Index)
            End Get
            Set(value As Boolean)
                SetSelected(Index, value)
            End Set
        End Property
    End Class

    ''' <summary>A VB6 ListBox with Style = 1; the engine picks it by name from VB6ListBox.</summary>
    Public Class VB6CheckedListBox
        Inherits CheckedListBox

        Private ReadOnly _itemData As New Dictionary(Of Integer, Integer)
        Private _itemDataValues As String
        Public Property Style As ListBoxConstants = ListBoxConstants.vbListBoxCheckbox

        Public Property ItemDataValues As String
            Get
                Return _itemDataValues
            End Get
            Set(value As String)
                _itemDataValues = value
                FillList(Items, _itemData, value)
            End Set
        End Property

        ''' <summary>
        ''' ItemData has no setter here, so code can only read the values that ItemDataValues loads.
        ''' In VB6, a ListBox's ItemData can also be assigned.
        ''' </summary>
        Public ReadOnly Property ItemData(Index As Short) As Integer
            Get
                Return If(_itemData.ContainsKey(Index), _itemData(Index), 0)
            End Get
        End Property
    End Class

    <VB6Object("VB.ComboBox", DefaultMember:="Text", IgnoreMembers:=Ignored & "|List|ItemData",
        TranslateMembers:=Common & ",ListIndex=SelectedIndex,SelStart=SelectionStart,SelLength=SelectionLength,SelText=SelectedText")>
    Public Class VB6ComboBox
        Inherits ComboBox

        Public Event Change() : Public Shadows Event Click() : Public Event DblClick() : Public Shadows Event DropDown() : Public Event Scroll()
        Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler

        Private ReadOnly _itemData As New Dictionary(Of Integer, Integer)

        <DesignerSerializationVisibility(Hidden)> Public Property ToolTipText As String = ""
        Public Property Style As ComboBoxConstants
        Public Property Locked As Boolean
        Private _itemDataValues As String
        Public Property ItemDataValues As String
            Get
                Return _itemDataValues
            End Get
            Set(value As String)
                _itemDataValues = value
                FillList(Items, _itemData, value)
            End Set
        End Property
        Public Property NewIndex As Short = -1

        Public Sub AddItem(Item As String, Optional Index As Object = Nothing)
            If Index Is Nothing Then NewIndex = CShort(Items.Add(Item)) Else Items.Insert(CInt(Index), Item) : NewIndex = CShort(Index)
        End Sub

        Public Sub RemoveItem(Index As Short)
            Items.RemoveAt(Index)
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public ReadOnly Property ListCount As Short
            Get
                Return CShort(Items.Count)
            End Get
        End Property

        Public Property List(Index As Short) As String
            Get
                Return CStr(Items(Index))
            End Get
            Set(value As String)
                Items(Index) = value
            End Set
        End Property

        Public Property ItemData(Index As Short) As Integer
            Get
                Return If(_itemData.ContainsKey(Index), _itemData(Index), 0)
            End Get
            Set(value As Integer)
                _itemData(Index) = value
            End Set
        End Property
    End Class

    <VB6Object("VB.PictureBox", DefaultMember:="Image", IgnoreMembers:=Ignored & "|ClipControls|HasDC|FontTransparent|Negotiate",
        TranslateMembers:=Common & ",Picture=Image,Align=Dock", TranslateProperties:="Picture=Image,Align=Dock")>
    Public Class VB6PictureBox
        Inherits PictureBox
        Implements IVB6ComponentContainer

        Public Event Change() : Public Shadows Event Click() : Public Event DblClick() : Public Shadows Event Paint() : Public Shadows Event Resize()
        Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        <DesignerSerializationVisibility(Hidden)> Public Property ToolTipText As String = ""
        Public Property AutoRedraw As Boolean
        Public Property ScaleMode As ScaleModeConstants = ScaleModeConstants.vbTwips
        Public Property ScaleLeft As Single
        Public Property ScaleTop As Single
        Private _scaleWidth, _scaleHeight As Single?

        ''' <summary>The client area in ScaleMode units, unless code sets it.</summary>
        Public Property ScaleWidth As Single
            Get
                Return If(_scaleWidth, ClientSize.Width * UnitToPixelRatio(ScaleMode, True))
            End Get
            Set(value As Single)
                _scaleWidth = value
            End Set
        End Property

        Public Property ScaleHeight As Single
            Get
                Return If(_scaleHeight, ClientSize.Height * UnitToPixelRatio(ScaleMode, False))
            End Get
            Set(value As Single)
                _scaleHeight = value
            End Set
        End Property
        Public Property CurrentX As Single
        Public Property CurrentY As Single
        Public Property DrawWidth As Short = 1
        Public Property DrawStyle As DrawStyleConstants
        Public Property DrawMode As DrawModeConstants = DrawModeConstants.vbCopyPen
        Public Property FillColor As Color
        Public Property FillStyle As FillStyleConstants = FillStyleConstants.vbFSTransparent

        Public Sub Cls()
            Invalidate()
        End Sub
    End Class

    <VB6Object("VB.Image", DefaultMember:="Image", IgnoreMembers:=Ignored, TranslateMembers:="Picture=Image", TranslateProperties:="Picture=Image")>
    Public Class VB6Image
        Inherits PictureBox

        Public Shadows Event Click() : Public Event DblClick()
        Public Shadows Event MouseDown As VB6MouseEventHandler : Public Shadows Event MouseUp As VB6MouseEventHandler : Public Shadows Event MouseMove As VB6MouseEventHandler

        <DesignerSerializationVisibility(Hidden)> Public Property ToolTipText As String = ""

        Public Property Stretch As Boolean
            Get
                Return SizeMode = PictureBoxSizeMode.StretchImage
            End Get
            Set(value As Boolean)
                ' Stretch False selects PictureBoxSizeMode.Normal, which leaves the control's size
                ' alone, unlike VB6, where an Image with Stretch False resizes itself to its
                ' picture.
                SizeMode = If(value, PictureBoxSizeMode.StretchImage, PictureBoxSizeMode.Normal)
            End Set
        End Property
    End Class

    <VB6Object("VB.HScrollBar", DefaultMember:="Value", IgnoreMembers:=Ignored, TranslateMembers:=Common & ",Min=Minimum,Max=Maximum", TranslateProperties:="Min=Minimum,Max=Maximum")>
    Public Class VB6HScrollBar
        Inherits HScrollBar

        Public Event Change() : Public Shadows Event Scroll() : Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
    End Class

    <VB6Object("VB.VScrollBar", DefaultMember:="Value", IgnoreMembers:=Ignored, TranslateMembers:=Common & ",Min=Minimum,Max=Maximum", TranslateProperties:="Min=Minimum,Max=Maximum")>
    Public Class VB6VScrollBar
        Inherits VScrollBar

        Public Event Change() : Public Shadows Event Scroll() : Public Shadows Event GotFocus() : Public Shadows Event LostFocus() : Public Event Validate As VB6CancelEventHandler
        Public Shadows Event KeyDown As VB6KeyEventHandler : Public Shadows Event KeyUp As VB6KeyEventHandler : Public Shadows Event KeyPress As VB6KeyPressEventHandler
    End Class

    ' Line and Shape have no window; Container names their container when it is not a VB6 container.
    <VB6Object("VB.Line", IgnoreMembers:="DrawMode")>
    Public Class VB6Line
        Inherits Control

        ''' <summary>
        ''' The coordinates, border and fill values of Line and Shape are only held. Nothing in
        ''' either class paints them, unlike VB6, where they draw on their container.
        ''' </summary>
        Public Shadows Property Container As Control
        Public Property X1 As Single
        Public Property Y1 As Single
        Public Property X2 As Single
        Public Property Y2 As Single
        Public Property BorderColor As Color
        Public Property BorderStyle As BorderStyleConstants = BorderStyleConstants.vbBSSolid
        Public Property BorderWidth As Short = 1
    End Class

    <VB6Object("VB.Shape", IgnoreMembers:="DrawMode")>
    Public Class VB6Shape
        Inherits Control

        Public Shadows Property Container As Control
        Public Property Shape As ShapeConstants
        Public Property BackStyle As BackFillStyleConstants
        Public Property BorderColor As Color
        Public Property BorderStyle As BorderStyleConstants = BorderStyleConstants.vbBSSolid
        Public Property BorderWidth As Short = 1
        Public Property FillColor As Color
        Public Property FillStyle As FillStyleConstants = FillStyleConstants.vbFSTransparent
    End Class

    <VB6Object("VB.Timer", DefaultMember:="Enabled", IgnoreMembers:="Left|Top")>
    Public Class VB6Timer
        Inherits System.Windows.Forms.Timer

        Public Event Timer()

        ''' <summary>Enabled, as VB6's default is; the designer code sets False where the .frm does.</summary>
        Public Sub New()
            Enabled = True
        End Sub

        Public Sub New(container As IContainer)
            MyBase.New(container)
            Enabled = True
        End Sub
    End Class

    ''' <summary>Stands in for a control of no known type.</summary>
    Public Class VB6Placeholder : Inherits Control : End Class

End Namespace
