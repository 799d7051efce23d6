' Declares empty marker types whose only content is a VB6Object attribute pairing a
' ComCtlLib-qualified name with a type from VBLibrary. The top-level VB5 classes each pair a
' control or collection name, for example ComCtlLib.ListView with VBLibrary.VB6ListView. The enums
' nested in class ComCtlLib pair each constants group with the same-named enum under
' VBLibrary.MSComctlLib, and they also spell out every member's numeric value. No class here has
' members and nothing runs, so a new pairing is one more attributed declaration in the same
' pattern.
Imports VBLibrary

Namespace MappingTypes

  ''' <summary>
  ''' The attribute string is the class name with its VB5 prefix replaced by "ComCtlLib.", and
  ''' MappingType names the VBLibrary type with a VB6 prefix in its place; every VB5 class in this
  ''' file follows that pattern and has an empty body.
  ''' </summary>
  <VB6Object("ComCtlLib.ListImage",
    MappingType:=GetType(VBLibrary.VB6ListImage))>
  Public Class VB5ListImage
  End Class

  ''' <summary>
  ''' Collection names pair with item names (ListImages/ListImage, ListItems/ListItem, Nodes/Node,
  ''' Panels/Panel, Tabs/Tab); each side is a separate class with its own attribute, so neither
  ''' mapping is derived from the other.
  ''' </summary>
  <VB6Object("ComCtlLib.ListImages",
    MappingType:=GetType(VBLibrary.VB6ListImages))>
  Public Class VB5ListImages
  End Class

  <VB6Object("ComCtlLib.ListItem",
    MappingType:=GetType(VBLibrary.VB6ListItem))>
  Public Class VB5ListItem
  End Class

  <VB6Object("ComCtlLib.ListItems",
    MappingType:=GetType(VBLibrary.VB6ListItems))>
  Public Class VB5ListItems
  End Class

  <VB6Object("ComCtlLib.ListView",
    MappingType:=GetType(VBLibrary.VB6ListView))>
  Public Class VB5ListView
  End Class

  <VB6Object("ComCtlLib.Node",
    MappingType:=GetType(VBLibrary.VB6Node))>
  Public Class VB5Node
  End Class

  <VB6Object("ComCtlLib.Nodes",
    MappingType:=GetType(VBLibrary.VB6Nodes))>
  Public Class VB5Nodes
  End Class

  <VB6Object("ComCtlLib.Panel",
    MappingType:=GetType(VBLibrary.VB6Panel))>
  Public Class VB5Panel
  End Class

  <VB6Object("ComCtlLib.Panels",
    MappingType:=GetType(VBLibrary.VB6Panels))>
  Public Class VB5Panels
  End Class

  <VB6Object("ComCtlLib.ProgressBar",
    MappingType:=GetType(VBLibrary.VB6ProgressBar))>
  Public Class VB5ProgressBar
  End Class

  <VB6Object("ComCtlLib.Slider",
    MappingType:=GetType(VBLibrary.VB6Slider))>
  Public Class VB5Slider
  End Class

  <VB6Object("ComCtlLib.StatusBar",
    MappingType:=GetType(VBLibrary.VB6StatusBar))>
  Public Class VB5StatusBar
  End Class

  <VB6Object("ComCtlLib.Tab",
    MappingType:=GetType(VBLibrary.VB6Tab))>
  Public Class VB5Tab
  End Class

  <VB6Object("ComCtlLib.Tabs",
    MappingType:=GetType(VBLibrary.VB6Tabs))>
  Public Class VB5Tabs
  End Class

  <VB6Object("ComCtlLib.TabStrip",
    MappingType:=GetType(VBLibrary.VB6TabStrip))>
  Public Class VB5TabStrip
  End Class

  <VB6Object("ComCtlLib.Toolbar",
    MappingType:=GetType(VBLibrary.VB6Toolbar))>
  Public Class VB5Toolbar
  End Class

  <VB6Object("ComCtlLib.TreeView",
    MappingType:=GetType(VBLibrary.VB6TreeView))>
  Public Class VB5TreeView
  End Class

  ''' <summary>
  ''' Nesting the enums in this class gives them .NET names of the form MappingTypes.ComCtlLib.X, so
  ''' the tail of each type name matches the string in its own attribute; the class itself carries
  ''' no attribute.
  ''' </summary>
  Public Class ComCtlLib
    ''' <summary>
    ''' Members are declared out of value order, but Enum.GetValues sorts by value and yields ccFlat
    ''' then cc3D; a field of this type left unset holds 0, which is ccFlat.
    ''' </summary>
    <VB6Object("ComCtlLib.AppearanceConstants", MappingType:=GetType(VBLibrary.MSComctlLib.AppearanceConstants))>
    Public Enum AppearanceConstants
      cc3D = 1
      ccFlat = 0
    End Enum

    <VB6Object("ComCtlLib.BorderStyleConstants", MappingType:=GetType(VBLibrary.MSComctlLib.BorderStyleConstants))>
    Public Enum BorderStyleConstants
      ccFixedSingle = 1
      ccNone = 0
    End Enum

    ''' <summary>
    ''' Values 0 through 5 are each used once, so any Integer in that range converts to exactly one
    ''' named member; any other Integer still converts without error but names no member.
    ''' </summary>
    <VB6Object("ComCtlLib.ButtonStyleConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ButtonStyleConstants))>
    Public Enum ButtonStyleConstants
      tbrButtonGroup = 2
      tbrCheck = 1
      tbrDefault = 0
      tbrDropdown = 5
      tbrPlaceholder = 4
      tbrSeparator = 3
    End Enum

    <VB6Object("ComCtlLib.ClipBoardConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ClipBoardConstants))>
    Public Enum ClipBoardConstants
      ccCFBitmap = 2
      ccCFDIB = 8
      ccCFEMetafile = 14
      ccCFFiles = 15
      ccCFMetafile = 3
      ccCFPalette = 9
      ''' <summary>
      ''' This is the only negative member here; Enum.GetValues orders by the unsigned bit pattern,
      ''' so -16639, read as 4294950657, comes after ccCFFiles = 15 rather than first.
      ''' </summary>
      ccCFRTF = -16639
      ccCFText = 1
    End Enum

    ''' <summary>
    ''' The lower-case names are used as declared; VB identifiers are case-insensitive, so code that
    ''' writes ccEnter or CCOVER binds to these members.
    ''' </summary>
    <VB6Object("ComCtlLib.DragOverConstants", MappingType:=GetType(VBLibrary.MSComctlLib.DragOverConstants))>
    Public Enum DragOverConstants
      ccenter = 0
      ccleave = 1
      ccover = 2
    End Enum

    ''' <summary>
    ''' All 35 values are distinct and fall in two bands, 5 to 680 and 35600 to 35700. Enum.GetName
    ''' therefore returns a single name for each of them and Nothing for any other Integer, such as
    ''' 35608.
    ''' </summary>
    <VB6Object("ComCtlLib.ErrorConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ErrorConstants))>
    Public Enum ErrorConstants
      ccBadObjectReference = 35610
      ccCircularReference = 35700
      ccCol1MustBeLeftAligned = 35604
      ccCollectionChangedDuringEnum = 35606
      ccDataNotSetForFormat = 676
      ccDataObjectLocked = 672
      ccElemNotFound = 35601
      ccElemNotPartOfCollection = 35605
      ccExpectedAnArgument = 673
      ccFormatNotByteArray = 675
      ccGetNotSupported = 394
      ccImageListLocked = 35617
      ccImageListMustBeInitialized = 35613
      ccIndexOutOfBounds = 35600
      ccInvalidKey = 35603
      ccInvalidObjectUse = 425
      ccInvalidPicture = 481
      ccInvalidProcedureCall = 5
      ccInvalidPropertyValue = 380
      ccInvalidSafeModeProcCall = 680
      ccMaxButtonsExceeded = 35619
      ccMaxPanelsExceeded = 35616
      ccMissingRequiredArg = 35607
      ccNonUniqueKey = 35602
      ccNotSameSize = 35615
      ccObjectVariableNotSet = 91
      ccOutOfMemory = 7
      ccReadOnlyIfHasImages = 35611
      ccRecursiveOleDrag = 674
      ccSetNotPermitted = 387
      ccSetNotSupported = 383
      ccSetNotSupportedAtRuntime = 382
      ccTypeMismatch = 13
      ccWouldIntroduceCycle = 35614
      ccWrongClipboardFormat = 461
    End Enum

    <VB6Object("ComCtlLib.ImageDrawConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ImageDrawConstants))>
    Public Enum ImageDrawConstants
      imlFocus = 3
      imlNormal = 0
      imlSelected = 2
      imlTransparent = 1
    End Enum

    ''' <summary>
    ''' This enum has the same 0 and 1 values as ListLabelEditConstants but is a distinct type, so
    ''' under Option Strict On, moving a value between them needs an explicit conversion.
    ''' </summary>
    <VB6Object("ComCtlLib.LabelEditConstants", MappingType:=GetType(VBLibrary.MSComctlLib.LabelEditConstants))>
    Public Enum LabelEditConstants
      tvwAutomatic = 0
      tvwManual = 1
    End Enum

    <VB6Object("ComCtlLib.ListArrangeConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ListArrangeConstants))>
    Public Enum ListArrangeConstants
      lvwAutoLeft = 1
      lvwAutoTop = 2
      lvwNone = 0
    End Enum

    <VB6Object("ComCtlLib.ListColumnAlignmentConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ListColumnAlignmentConstants))>
    Public Enum ListColumnAlignmentConstants
      lvwColumnCenter = 2
      lvwColumnLeft = 0
      lvwColumnRight = 1
    End Enum

    <VB6Object("ComCtlLib.ListFindItemHowConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ListFindItemHowConstants))>
    Public Enum ListFindItemHowConstants
      lvwPartial = 1
      lvwWhole = 0
    End Enum

    <VB6Object("ComCtlLib.ListFindItemWhereConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ListFindItemWhereConstants))>
    Public Enum ListFindItemWhereConstants
      lvwSubItem = 1
      lvwTag = 2
      lvwText = 0
    End Enum

    <VB6Object("ComCtlLib.ListLabelEditConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ListLabelEditConstants))>
    Public Enum ListLabelEditConstants
      lvwAutomatic = 0
      lvwManual = 1
    End Enum

    <VB6Object("ComCtlLib.ListSortOrderConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ListSortOrderConstants))>
    Public Enum ListSortOrderConstants
      lvwAscending = 0
      lvwDescending = 1
    End Enum

    <VB6Object("ComCtlLib.ListViewConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ListViewConstants))>
    Public Enum ListViewConstants
      lvwIcon = 0
      lvwList = 2
      lvwReport = 3
      lvwSmallIcon = 1
    End Enum

    ''' <summary>
    ''' The values 0 through 15 are each used once, plus ccCustom at 99. A value such as 50 still
    ''' converts to this type, but Enum.IsDefined returns False for it.
    ''' </summary>
    <VB6Object("ComCtlLib.MousePointerConstants", MappingType:=GetType(VBLibrary.MSComctlLib.MousePointerConstants))>
    Public Enum MousePointerConstants
      ccArrow = 1
      ccArrowHourglass = 13
      ccArrowQuestion = 14
      ccCross = 2
      ccCustom = 99
      ccDefault = 0
      ccHourglass = 11
      ccIBeam = 3
      ccIcon = 4
      ccNoDrop = 12
      ccSize = 5
      ccSizeAll = 15
      ccSizeEW = 9
      ccSizeNESW = 6
      ccSizeNS = 7
      ccSizeNWSE = 8
      ccUpArrow = 10
    End Enum

    <VB6Object("ComCtlLib.OLEDragConstants", MappingType:=GetType(VBLibrary.MSComctlLib.OLEDragConstants))>
    Public Enum OLEDragConstants
      ccOLEDragAutomatic = 1
      ccOLEDragManual = 0
    End Enum

    <VB6Object("ComCtlLib.OLEDropConstants", MappingType:=GetType(VBLibrary.MSComctlLib.OLEDropConstants))>
    Public Enum OLEDropConstants
      ccoledropmanual = 1
      ccoledropnone = 0
    End Enum

    <VB6Object("ComCtlLib.OLEDropEffectConstants", MappingType:=GetType(VBLibrary.MSComctlLib.OLEDropEffectConstants))>
    Public Enum OLEDropEffectConstants
      ccoledropeffectcopy = 1
      ccoledropeffectmove = 2
      ccoledropeffectnone = 0
      ''' <summary>
      ''' The hex literal &amp;H80000000 is an Integer with only the sign bit set, value
      ''' -2147483648. It therefore sorts last in Enum.GetValues (unsigned 2147483648), and Or-ing
      ''' it with ccoledropeffectcopy gives -2147483647.
      ''' </summary>
      ccoledropeffectscroll = &H80000000
    End Enum

    <VB6Object("ComCtlLib.OrientationConstants", MappingType:=GetType(VBLibrary.MSComctlLib.OrientationConstants))>
    Public Enum OrientationConstants
      ccOrientationHorizontal = 0
      ccOrientationVertical = 1
    End Enum

    <VB6Object("ComCtlLib.PanelAlignmentConstants", MappingType:=GetType(VBLibrary.MSComctlLib.PanelAlignmentConstants))>
    Public Enum PanelAlignmentConstants
      sbrCenter = 1
      sbrLeft = 0
      sbrRight = 2
    End Enum

    <VB6Object("ComCtlLib.PanelAutoSizeConstants", MappingType:=GetType(VBLibrary.MSComctlLib.PanelAutoSizeConstants))>
    Public Enum PanelAutoSizeConstants
      sbrContents = 2
      sbrNoAutoSize = 0
      sbrSpring = 1
    End Enum

    <VB6Object("ComCtlLib.PanelBevelConstants", MappingType:=GetType(VBLibrary.MSComctlLib.PanelBevelConstants))>
    Public Enum PanelBevelConstants
      sbrInset = 1
      sbrNoBevel = 0
      sbrRaised = 2
    End Enum

    <VB6Object("ComCtlLib.PanelStyleConstants", MappingType:=GetType(VBLibrary.MSComctlLib.PanelStyleConstants))>
    Public Enum PanelStyleConstants
      sbrCaps = 1
      sbrDate = 6
      sbrIns = 3
      sbrKana = 7
      sbrNum = 2
      sbrScrl = 4
      sbrText = 0
      sbrTime = 5
    End Enum

    <VB6Object("ComCtlLib.SbarStyleConstants", MappingType:=GetType(VBLibrary.MSComctlLib.SbarStyleConstants))>
    Public Enum SbarStyleConstants
      sbrNormal = 0
      sbrSimple = 1
    End Enum

    <VB6Object("ComCtlLib.TabStyleConstants", MappingType:=GetType(VBLibrary.MSComctlLib.TabStyleConstants))>
    Public Enum TabStyleConstants
      tabButtons = 1
      tabFlatButtons = 2
      tabTabs = 0
    End Enum

    <VB6Object("ComCtlLib.TabWidthStyleConstants", MappingType:=GetType(VBLibrary.MSComctlLib.TabWidthStyleConstants))>
    Public Enum TabWidthStyleConstants
      tabFixed = 2
      tabJustified = 0
      tabNonJustified = 1
    End Enum

    <VB6Object("ComCtlLib.TickStyleConstants", MappingType:=GetType(VBLibrary.MSComctlLib.TickStyleConstants))>
    Public Enum TickStyleConstants
      sldBoth = 2
      sldBottomRight = 0
      sldNoTicks = 3
      sldTopLeft = 1
    End Enum

    <VB6Object("ComCtlLib.TreeLineStyleConstants", MappingType:=GetType(VBLibrary.MSComctlLib.TreeLineStyleConstants))>
    Public Enum TreeLineStyleConstants
      tvwRootLines = 1
      tvwTreeLines = 0
    End Enum

    ''' <summary>
    ''' An unset variable of this type holds 0, which is tvwFirst; tvwChild = 4 is the largest
    ''' value.
    ''' </summary>
    <VB6Object("ComCtlLib.TreeRelationshipConstants", MappingType:=GetType(VBLibrary.MSComctlLib.TreeRelationshipConstants))>
    Public Enum TreeRelationshipConstants
      tvwChild = 4
      tvwFirst = 0
      tvwLast = 1
      tvwNext = 2
      tvwPrevious = 3
    End Enum

    ''' <summary>
    ''' The values 0 to 7 each appear once and follow a bit pattern. Names with Treelines carry 4,
    ''' names with Plus carry 2, and names with Picture carry 1, so tvwTreelinesPlusMinusPictureText
    ''' = 4 + 2 + 1 = 7. There is no Flags attribute, so ToString of an unnamed combination prints
    ''' the number.
    ''' </summary>
    <VB6Object("ComCtlLib.TreeStyleConstants", MappingType:=GetType(VBLibrary.MSComctlLib.TreeStyleConstants))>
    Public Enum TreeStyleConstants
      tvwPictureText = 1
      tvwPlusMinusText = 2
      tvwPlusPictureText = 3
      tvwTextOnly = 0
      tvwTreelinesPictureText = 5
      tvwTreelinesPlusMinusPictureText = 7
      tvwTreelinesPlusMinusText = 6
      tvwTreelinesText = 4
    End Enum

    ''' <summary>
    ''' This enum has the same two values as AppearanceConstants but is a separate type, so the two
    ''' are not interchangeable without a conversion.
    ''' </summary>
    <VB6Object("ComCtlLib.VB4AppearanceConstants", MappingType:=GetType(VBLibrary.MSComctlLib.VB4AppearanceConstants))>
    Public Enum VB4AppearanceConstants
      vb3D = 1
      vbFlat = 0
    End Enum

    <VB6Object("ComCtlLib.ValueConstants", MappingType:=GetType(VBLibrary.MSComctlLib.ValueConstants))>
    Public Enum ValueConstants
      tbrPressed = 1
      tbrUnpressed = 0
    End Enum
  End Class
End Namespace
