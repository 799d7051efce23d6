' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' Enums. The VB6 library enums carry VB6's documented names and values and a <VB6Object("LIB.Name")>
' tag, so the engine resolves VB6 constants to them.
Option Strict On

Namespace VBLibrary

    ''' <summary>How a binary (.frx) property value is stored.</summary>
    Public Enum VB6BinaryFormat
        None = 0
        Invalid = None ' one value: the engine passes None where Invalid means "format not known"
        Text
        ShortString
        LongString
        [Object]
        Ole
        Icon
        ImageListBinary
        StringArray
        ListControlItems = StringArray ' a list control's List: a count, then each item's length and text
        StringArrayWithData
        ToolboxBar
        ActiveData_Array
        MSForms_Array
        OLE_Array
        PictureBox_Array
        Serialized_Array
    End Enum

    ''' <summary>Image file kinds; Image, Icon and Cursor are other names of BMP, ICO and CUR.</summary>
    Public Enum ImgFormat
        None = 0
        BMP = 1
        ICO = 2
        CUR = 3
        Image = BMP
        Icon = ICO
        Cursor = CUR
    End Enum

    ''' <summary>How a property is assigned: Let, Set, or either.</summary>
    Public Enum PropertyAssignmentKind
        [Let] = 1
        [Set] = 2
        LetOrSet = 3
    End Enum

    Public Enum VB6AppearanceConstants
        vbFlat = 0
        vb3D = 1
    End Enum

    Public Enum VB6BorderStyleConstants
        vbBSNone = 0
        vbFixedSingle = 1
    End Enum

End Namespace

Namespace VBLibrary.VBRUN

    <VB6Object("VBRUN.AlignmentConstants")>
    Public Enum AlignmentConstants
        vbLeftJustify = 0
        vbRightJustify = 1
        vbCenter = 2
    End Enum

    <VB6Object("VBRUN.AlignConstants")>
    Public Enum AlignConstants
        vbAlignNone = 0
        vbAlignTop = 1
        vbAlignBottom = 2
        vbAlignLeft = 3
        vbAlignRight = 4
    End Enum

    <VB6Object("VBRUN.BackFillStyleConstants")>
    Public Enum BackFillStyleConstants
        vbTransparent = 0
        vbOpaque = 1
    End Enum

    <VB6Object("VBRUN.BorderStyleConstants")>
    Public Enum BorderStyleConstants
        vbTransparent = 0
        vbBSSolid = 1
        vbBSDash = 2
        vbBSDot = 3
        vbBSDashDot = 4
        vbBSDashDotDot = 5
        vbBSInsideSolid = 6
    End Enum

    <VB6Object("VBRUN.ButtonConstants")>
    Public Enum ButtonConstants
        vbButtonStandard = 0
        vbButtonGraphical = 1
    End Enum

    <VB6Object("VBRUN.CheckBoxConstants")>
    Public Enum CheckBoxConstants
        vbUnchecked = 0
        vbChecked = 1
        vbGrayed = 2
    End Enum

    <VB6Object("VBRUN.ClipBoardConstants")>
    Public Enum ClipBoardConstants
        vbCFLink = &HFFFFBF00
        vbCFRTF = &HFFFFBF01
        vbCFText = 1
        vbCFBitmap = 2
        vbCFMetafile = 3
        vbCFDIB = 8
        vbCFPalette = 9
        vbCFEMetafile = 14
        vbCFFiles = 15
    End Enum

    <VB6Object("VBRUN.ComboBoxConstants")>
    Public Enum ComboBoxConstants
        vbComboDropdown = 0
        vbComboSimple = 1
        vbComboDropdownList = 2
    End Enum

    <VB6Object("VBRUN.DragOverConstants")>
    Public Enum DragOverConstants
        vbEnter = 0
        vbLeave = 1
        vbOver = 2
    End Enum

    <VB6Object("VBRUN.DrawModeConstants")>
    Public Enum DrawModeConstants
        vbBlackness = 1
        vbNotMergePen = 2
        vbMaskNotPen = 3
        vbNotCopyPen = 4
        vbMaskPenNot = 5
        vbInvert = 6
        vbXorPen = 7
        vbNotMaskPen = 8
        vbMaskPen = 9
        vbNotXorPen = 10
        vbNop = 11
        vbMergeNotPen = 12
        vbCopyPen = 13
        vbMergePenNot = 14
        vbMergePen = 15
        vbWhiteness = 16
    End Enum

    <VB6Object("VBRUN.DrawStyleConstants")>
    Public Enum DrawStyleConstants
        vbSolid = 0
        vbDash = 1
        vbDot = 2
        vbDashDot = 3
        vbDashDotDot = 4
        vbInvisible = 5
        vbInsideSolid = 6
    End Enum

    <VB6Object("VBRUN.FillStyleConstants")>
    Public Enum FillStyleConstants
        vbFSSolid = 0
        vbFSTransparent = 1
        vbHorizontalLine = 2
        vbVerticalLine = 3
        vbUpwardDiagonal = 4
        vbDownwardDiagonal = 5
        vbCross = 6
        vbDiagonalCross = 7
    End Enum

    <VB6Object("VBRUN.FormArrangeConstants")>
    Public Enum FormArrangeConstants
        vbCascade = 0
        vbTileHorizontal = 1
        vbTileVertical = 2
        vbArrangeIcons = 3
    End Enum

    <VB6Object("VBRUN.FormBorderStyleConstants")>
    Public Enum FormBorderStyleConstants
        vbBSNone = 0
        vbFixedSingle = 1
        vbSizable = 2
        vbFixedDouble = 3
        vbFixedToolWindow = 4
        vbSizableToolWindow = 5
    End Enum

    <VB6Object("VBRUN.FormShowConstants")>
    Public Enum FormShowConstants
        vbModeless = 0
        vbModal = 1
    End Enum

    <VB6Object("VBRUN.FormWindowStateConstants")>
    Public Enum FormWindowStateConstants
        vbNormal = 0
        vbMinimized = 1
        vbMaximized = 2
    End Enum

    <VB6Object("VBRUN.ListBoxConstants")>
    Public Enum ListBoxConstants
        vbListBoxStandard = 0
        vbListBoxCheckbox = 1
    End Enum

    <VB6Object("VBRUN.MenuControlConstants")>
    Public Enum MenuControlConstants
        vbPopupMenuLeftAlign = 0
        vbPopupMenuLeftButton = 0
        vbPopupMenuRightButton = 2
        vbPopupMenuCenterAlign = 4
        vbPopupMenuRightAlign = 8
    End Enum

    <VB6Object("VBRUN.MouseButtonConstants")>
    Public Enum MouseButtonConstants
        vbLeftButton = 1
        vbRightButton = 2
        vbMiddleButton = 4
    End Enum

    <VB6Object("VBRUN.MousePointerConstants")>
    Public Enum MousePointerConstants
        vbDefault = 0
        vbArrow = 1
        vbCrosshair = 2
        vbIbeam = 3
        vbIconPointer = 4
        vbSizePointer = 5
        vbSizeNESW = 6
        vbSizeNS = 7
        vbSizeNWSE = 8
        vbSizeWE = 9
        vbUpArrow = 10
        vbHourglass = 11
        vbNoDrop = 12
        vbArrowHourglass = 13
        vbArrowQuestion = 14
        vbSizeAll = 15
        vbCustom = 99
    End Enum

    <VB6Object("VBRUN.MultiSelectConstants")>
    Public Enum MultiSelectConstants
        vbMultiSelectNone = 0
        vbMultiSelectSimple = 1
        vbMultiSelectExtended = 2
    End Enum

    <VB6Object("VBRUN.OLEDragConstants")>
    Public Enum OLEDragConstants
        vbOLEDragManual = 0
        vbOLEDragAutomatic = 1
    End Enum

    <VB6Object("VBRUN.OLEDropConstants")>
    Public Enum OLEDropConstants
        vbOLEDropNone = 0
        vbOLEDropManual = 1
        vbOLEDropAutomatic = 2
    End Enum

    <VB6Object("VBRUN.OLEDropEffectConstants")>
    Public Enum OLEDropEffectConstants
        vbDropEffectScroll = &H80000000
        vbDropEffectNone = 0
        vbDropEffectCopy = 1
        vbDropEffectMove = 2
    End Enum

    <VB6Object("VBRUN.QueryUnloadConstants")>
    Public Enum QueryUnloadConstants
        vbFormControlMenu = 0
        vbFormCode = 1
        vbAppWindows = 2
        vbAppTaskManager = 3
        vbFormMDIForm = 4
        vbFormOwner = 5
    End Enum

    <VB6Object("VBRUN.ColorConstants")>
    Public Enum ColorConstants
        vbBlack = &H0
        vbRed = &HFF
        vbGreen = &HFF00
        vbYellow = &HFFFF
        vbBlue = &HFF0000
        vbMagenta = &HFF00FF
        vbCyan = &HFFFF00
        vbWhite = &HFFFFFF
    End Enum

    <VB6Object("VBRUN.SystemColorConstants")>
    Public Enum SystemColorConstants
        vbScrollBars = &H80000000
        vbDesktop = &H80000001
        vbActiveTitleBar = &H80000002
        vbInactiveTitleBar = &H80000003
        vbMenuBar = &H80000004
        vbWindowBackground = &H80000005
        vbWindowFrame = &H80000006
        vbMenuText = &H80000007
        vbWindowText = &H80000008
        vbTitleBarText = &H80000009
        vbActiveTitleBarText = &H80000009
        vbActiveBorder = &H8000000A
        vbInactiveBorder = &H8000000B
        vbApplicationWorkspace = &H8000000C
        vbHighlight = &H8000000D
        vbHighlightText = &H8000000E
        vbButtonFace = &H8000000F
        vb3DFace = &H8000000F
        vbButtonShadow = &H80000010
        vb3DShadow = &H80000010
        vbGrayText = &H80000011
        vbButtonText = &H80000012
        vbInactiveTitleBarText = &H80000013
        vbInactiveCaptionText = &H80000013
        vb3DHighlight = &H80000014
        vb3DDKShadow = &H80000015
        vb3DLight = &H80000016
        vbInfoText = &H80000017
        vbInfoBackground = &H80000018
    End Enum

    <VB6Object("VBRUN.LoadResConstants")>
    Public Enum LoadResConstants
        vbResBitmap = 0
        vbResIcon = 1
        vbResCursor = 2
    End Enum

    <VB6Object("VBRUN.ScaleModeConstants")>
    Public Enum ScaleModeConstants
        vbUser = 0
        vbTwips = 1
        vbPoints = 2
        vbPixels = 3
        vbCharacters = 4
        vbInches = 5
        vbMillimeters = 6
        vbCentimeters = 7
        vbHimetric = 8
        vbContainerPosition = 9
        vbContainerSize = 10
    End Enum

    <VB6Object("VBRUN.ScrollBarConstants")>
    Public Enum ScrollBarConstants
        vbSBNone = 0
        vbHorizontal = 1
        vbVertical = 2
        vbBoth = 3
    End Enum

    <VB6Object("VBRUN.ShapeConstants")>
    Public Enum ShapeConstants
        vbShapeRectangle = 0
        vbShapeSquare = 1
        vbShapeOval = 2
        vbShapeCircle = 3
        vbShapeRoundedRectangle = 4
        vbShapeRoundedSquare = 5
    End Enum

    <VB6Object("VBRUN.ShiftConstants")>
    Public Enum ShiftConstants
        vbShiftMask = 1
        vbCtrlMask = 2
        vbAltMask = 4
    End Enum

    <VB6Object("VBRUN.StartUpPositionConstants")>
    Public Enum StartUpPositionConstants
        vbStartUpManual = 0
        vbStartUpOwner = 1
        vbStartUpScreen = 2
        vbStartUpWindowsDefault = 3
    End Enum

    <VB6Object("VBRUN.ZOrderConstants")>
    Public Enum ZOrderConstants
        vbBringToFront = 0
        vbSendToBack = 1
    End Enum

    ''' <summary>Options of the graphic methods (Line, Circle, PSet, ...) in converted code.</summary>
    <Flags>
    Public Enum GraphicsOptions
        None = 0
        [Step] = 1
        Step2 = 2
        Box = 4
        BoxFilled = 8
    End Enum

End Namespace

Namespace VBLibrary.VBA

    <VB6Object("VBA.VbCalendar")>
    Public Enum VbCalendar
        vbCalGreg = 0
        vbCalHijri = 1
    End Enum

    <VB6Object("VBA.VbIMEStatus")>
    Public Enum VbIMEStatus
        vbIMENoOp = 0
        vbIMEOn = 1
        vbIMEOff = 2
        vbIMEDisable = 3
        vbIMEHiragana = 4
        vbIMEKatakanaDbl = 5
        vbIMEKatakanaSng = 6
        vbIMEAlphaDbl = 7
        vbIMEAlphaSng = 8
    End Enum

End Namespace

Namespace VBLibrary.MSComctlLib

    <VB6Object("MSComctlLib.AppearanceConstants")>
    Public Enum AppearanceConstants
        ccFlat = 0
        cc3D = 1
    End Enum

    <VB6Object("MSComctlLib.BorderStyleConstants")>
    Public Enum BorderStyleConstants
        ccNone = 0
        ccFixedSingle = 1
    End Enum

    <VB6Object("MSComctlLib.ButtonStyleConstants")>
    Public Enum ButtonStyleConstants
        tbrDefault = 0
        tbrCheck = 1
        tbrButtonGroup = 2
        tbrSeparator = 3
        tbrPlaceholder = 4
        tbrDropdown = 5
    End Enum

    <VB6Object("MSComctlLib.ClipBoardConstants")>
    Public Enum ClipBoardConstants
        ccCFRTF = -16639
        ccCFText = 1
        ccCFBitmap = 2
        ccCFMetafile = 3
        ccCFDIB = 8
        ccCFPalette = 9
        ccCFEMetafile = 14
        ccCFFiles = 15
    End Enum

    <VB6Object("MSComctlLib.DragOverConstants")>
    Public Enum DragOverConstants
        ccEnter = 0
        ccLeave = 1
        ccOver = 2
    End Enum

    <VB6Object("MSComctlLib.ErrorConstants")>
    Public Enum ErrorConstants
        ccInvalidProcedureCall = 5
        ccOutOfMemory = 7
        ccTypeMismatch = 13
        ccObjectVariableNotSet = 91
        ccInvalidPropertyValue = 380
        ccSetNotSupportedAtRuntime = 382
        ccSetNotSupported = 383
        ccSetNotPermitted = 387
        ccGetNotSupported = 394
        ccInvalidObjectUse = 425
        ccWrongClipboardFormat = 461
        ccInvalidPicture = 481
        ccDataObjectLocked = 672
        ccExpectedAnArgument = 673
        ccRecursiveOleDrag = 674
        ccFormatNotByteArray = 675
        ccDataNotSetForFormat = 676
        ccInvalidSafeModeProcCall = 680
        ccIndexOutOfBounds = 35600
        ccElemNotFound = 35601
        ccNonUniqueKey = 35602
        ccInvalidKey = 35603
        ccCol1MustBeLeftAligned = 35604
        ccElemNotPartOfCollection = 35605
        ccCollectionChangedDuringEnum = 35606
        ccMissingRequiredArg = 35607
        ccBadObjectReference = 35610
        ccReadOnlyIfHasImages = 35611
        ccImageListMustBeInitialized = 35613
        ccWouldIntroduceCycle = 35614
        ccNotSameSize = 35615
        ccMaxPanelsExceeded = 35616
        ccImageListLocked = 35617
        ccMaxButtonsExceeded = 35619
        ccCircularReference = 35700
    End Enum

    <VB6Object("MSComctlLib.ImageDrawConstants")>
    Public Enum ImageDrawConstants
        imlNormal = 0
        imlTransparent = 1
        imlSelected = 2
        imlFocus = 3
    End Enum

    <VB6Object("MSComctlLib.LabelEditConstants")>
    Public Enum LabelEditConstants
        tvwAutomatic = 0
        tvwManual = 1
    End Enum

    <VB6Object("MSComctlLib.ListArrangeConstants")>
    Public Enum ListArrangeConstants
        lvwNone = 0
        lvwAutoLeft = 1
        lvwAutoTop = 2
    End Enum

    <VB6Object("MSComctlLib.ListColumnAlignmentConstants")>
    Public Enum ListColumnAlignmentConstants
        lvwColumnLeft = 0
        lvwColumnRight = 1
        lvwColumnCenter = 2
    End Enum

    <VB6Object("MSComctlLib.ListFindItemHowConstants")>
    Public Enum ListFindItemHowConstants
        lvwWhole = 0
        lvwPartial = 1
    End Enum

    <VB6Object("MSComctlLib.ListFindItemWhereConstants")>
    Public Enum ListFindItemWhereConstants
        lvwText = 0
        lvwSubItem = 1
        lvwTag = 2
    End Enum

    <VB6Object("MSComctlLib.ListLabelEditConstants")>
    Public Enum ListLabelEditConstants
        lvwAutomatic = 0
        lvwManual = 1
    End Enum

    <VB6Object("MSComctlLib.ListSortOrderConstants")>
    Public Enum ListSortOrderConstants
        lvwAscending = 0
        lvwDescending = 1
    End Enum

    <VB6Object("MSComctlLib.ListViewConstants")>
    Public Enum ListViewConstants
        lvwIcon = 0
        lvwSmallIcon = 1
        lvwList = 2
        lvwReport = 3
    End Enum

    <VB6Object("MSComctlLib.MousePointerConstants")>
    Public Enum MousePointerConstants
        ccDefault = 0
        ccArrow = 1
        ccCross = 2
        ccIBeam = 3
        ccIcon = 4
        ccSize = 5
        ccSizeNESW = 6
        ccSizeNS = 7
        ccSizeNWSE = 8
        ccSizeEW = 9
        ccUpArrow = 10
        ccHourglass = 11
        ccNoDrop = 12
        ccArrowHourglass = 13
        ccArrowQuestion = 14
        ccSizeAll = 15
        ccCustom = 99
    End Enum

    <VB6Object("MSComctlLib.OLEDragConstants")>
    Public Enum OLEDragConstants
        ccOLEDragManual = 0
        ccOLEDragAutomatic = 1
    End Enum

    <VB6Object("MSComctlLib.OLEDropConstants")>
    Public Enum OLEDropConstants
        ccOLEDropNone = 0
        ccOLEDropManual = 1
    End Enum

    <VB6Object("MSComctlLib.OLEDropEffectConstants")>
    Public Enum OLEDropEffectConstants
        ccOLEDropEffectScroll = &H80000000
        ccOLEDropEffectNone = 0
        ccOLEDropEffectCopy = 1
        ccOLEDropEffectMove = 2
    End Enum

    <VB6Object("MSComctlLib.OrientationConstants")>
    Public Enum OrientationConstants
        ccOrientationHorizontal = 0
        ccOrientationVertical = 1
    End Enum

    <VB6Object("MSComctlLib.PanelAlignmentConstants")>
    Public Enum PanelAlignmentConstants
        sbrLeft = 0
        sbrCenter = 1
        sbrRight = 2
    End Enum

    <VB6Object("MSComctlLib.PanelAutoSizeConstants")>
    Public Enum PanelAutoSizeConstants
        sbrNoAutoSize = 0
        sbrSpring = 1
        sbrContents = 2
    End Enum

    <VB6Object("MSComctlLib.PanelBevelConstants")>
    Public Enum PanelBevelConstants
        sbrNoBevel = 0
        sbrInset = 1
        sbrRaised = 2
    End Enum

    <VB6Object("MSComctlLib.PanelStyleConstants")>
    Public Enum PanelStyleConstants
        sbrText = 0
        sbrCaps = 1
        sbrNum = 2
        sbrIns = 3
        sbrScrl = 4
        sbrTime = 5
        sbrDate = 6
        sbrKana = 7
    End Enum

    <VB6Object("MSComctlLib.PlacementConstants")>
    Public Enum PlacementConstants
        tabPlacementTop = 0
        tabPlacementBottom = 1
        tabPlacementLeft = 2
        tabPlacementRight = 3
    End Enum

    <VB6Object("MSComctlLib.SbarStyleConstants")>
    Public Enum SbarStyleConstants
        sbrNormal = 0
        sbrSimple = 1
    End Enum

    <VB6Object("MSComctlLib.ScrollingConstants")>
    Public Enum ScrollingConstants
        ccScrollingStandard = 0
        ccScrollingSmooth = 1
    End Enum

    <VB6Object("MSComctlLib.TabStyleConstants")>
    Public Enum TabStyleConstants
        tabTabs = 0
        tabButtons = 1
        tabFlatButtons = 2
    End Enum

    <VB6Object("MSComctlLib.TabWidthStyleConstants")>
    Public Enum TabWidthStyleConstants
        tabJustified = 0
        tabNonJustified = 1
        tabFixed = 2
    End Enum

    <VB6Object("MSComctlLib.TickStyleConstants")>
    Public Enum TickStyleConstants
        sldBottomRight = 0
        sldTopLeft = 1
        sldBoth = 2
        sldNoTicks = 3
    End Enum

    <VB6Object("MSComctlLib.TextPositionConstants")>
    Public Enum TextPositionConstants
        sldAboveLeft = 0
        sldBelowRight = 1
    End Enum

    <VB6Object("MSComctlLib.ToolbarStyleConstants")>
    Public Enum ToolbarStyleConstants
        tbrStandard = 0
        tbrFlat = 1
    End Enum

    <VB6Object("MSComctlLib.ToolbarTextAlignConstants")>
    Public Enum ToolbarTextAlignConstants
        tbrTextAlignBottom = 0
        tbrTextAlignRight = 1
    End Enum

    <VB6Object("MSComctlLib.TreeLineStyleConstants")>
    Public Enum TreeLineStyleConstants
        tvwTreeLines = 0
        tvwRootLines = 1
    End Enum

    <VB6Object("MSComctlLib.TreeRelationshipConstants")>
    Public Enum TreeRelationshipConstants
        tvwFirst = 0
        tvwLast = 1
        tvwNext = 2
        tvwPrevious = 3
        tvwChild = 4
    End Enum

    <VB6Object("MSComctlLib.TreeStyleConstants")>
    Public Enum TreeStyleConstants
        tvwTextOnly = 0
        tvwPictureText = 1
        tvwPlusMinusText = 2
        tvwPlusPictureText = 3
        tvwTreelinesText = 4
        tvwTreelinesPictureText = 5
        tvwTreelinesPlusMinusText = 6
        tvwTreelinesPlusMinusPictureText = 7
    End Enum

    <VB6Object("MSComctlLib.VB4AppearanceConstants")>
    Public Enum VB4AppearanceConstants
        vbFlat = 0
        vb3D = 1
    End Enum

    <VB6Object("MSComctlLib.ValueConstants")>
    Public Enum ValueConstants
        tbrUnpressed = 0
        tbrPressed = 1
    End Enum
End Namespace

Namespace VBLibrary.MSComCtl2

    <VB6Object("MSComCtl2.AlignmentConstants")>
    Public Enum AlignmentConstants
        cc2AlignmentLeft = 0
        cc2AlignmentRight = 1
    End Enum

    <VB6Object("MSComCtl2.BackStyleConstants")>
    Public Enum BackStyleConstants
        cc2BackstyleTransparent = 0
        cc2BackstyleOpaque = 1
    End Enum

    <VB6Object("MSComCtl2.ClipBoardConstants")>
    Public Enum ClipBoardConstants
        cc2CFRTF = &HFFFFBF01
        cc2CFText = 1
        cc2CFBitmap = 2
        cc2CFMetafile = 3
        cc2CFDIB = 8
        cc2CFPalette = 9
        cc2CFEMetafile = 14
        cc2CFFiles = 15
    End Enum

    <VB6Object("MSComCtl2.DayConstants")>
    Public Enum DayConstants
        mvwSunday = 1
        mvwMonday = 2
        mvwTuesday = 3
        mvwWednesday = 4
        mvwThursday = 5
        mvwFriday = 6
        mvwSaturday = 7
    End Enum

    <VB6Object("MSComCtl2.DragOverConstants")>
    Public Enum DragOverConstants
        cc2Enter = 0
        cc2Leave = 1
        cc2Over = 2
    End Enum

    <VB6Object("MSComCtl2.ErrorConstants")>
    Public Enum ErrorConstants
        cc2InvalidProcedureCall = 5
        cc2BadFileNameOrNumber = 52
        cc2FileNotFound = 53
        cc2InvalidPropertyValue = 380
        cc2SetNotSupportedAtRuntime = 382
        cc2SetNotSupported = 383
        cc2GetNotSupported = 394
        cc2InvalidObjectUse = 425
        cc2WrongClipboardFormat = 461
        cc2DataObjectLocked = 672
        cc2ExpectedAnArgument = 673
        cc2RecursiveOleDrag = 674
        cc2FormatNotByteArray = 675
        cc2DataNotSetForFormat = 676
        cc2InconsistentObject = 35750
        cc2ErrorDuringSet = 35751
        cc2ErrorOpeningVideo = 35752
        cc2ErrorPlayingVideo = 35753
        cc2NoValidBuddyCtl = 35754
        cc2VideoNotOpen = 35755
        cc2AutoBuddyNotSet = 35756
        cc2ErrorStoppingVideo = 35757
        cc2ErrorClosingVideo = 35758
        cc2CantStopAutoPlay = 35759
        cc2BuddyNotASibling = 35760
        cc2NoUpDownAsBuddy = 35761
        cc2InvalidRange = 35770
        cc2InvalidMaxDate = 35771
        cc2InvalidMinDate = 35772
        cc2DateOutOfRange = 35773
        cc2InvalidMaxDateMin = 35774
        cc2InvalidMinDateMax = 35775
        cc2InvalidRowColValue = 35776
        cc2InvalidRowColTotal = 35777
        cc2MonthViewError = 35778
        cc2SetDayMultiSelectOn = 35779
        cc2SetDayOfWeekMultiSelectOn = 35780
        cc2SetMonthMultiSelectOn = 35781
        cc2SetWeekMultiSelectOn = 35782
        cc2SetYearMultiSelectOn = 35783
        cc2SetMaxSelCountMultiSelectOff = 35784
        cc2SetSelEndMultiSelectOff = 35785
        cc2SetSelStartMultiSelectOff = 35786
        cc2NullValueNotAllowed = 35787
        cc2DTPickerError = 35788
        cc2ScrollValueOutOfRange = 35789
    End Enum

    <VB6Object("MSComCtl2.FormatConstants")>
    Public Enum FormatConstants
        dtpLongDate = 0
        dtpShortDate = 1
        dtpTime = 2
        dtpCustom = 3
    End Enum

    <VB6Object("MSComCtl2.OLEDropConstants")>
    Public Enum OLEDropConstants
        cc2OLEDropNone = 0
        cc2OLEDropManual = 1
    End Enum

    <VB6Object("MSComCtl2.OLEDropEffectConstants")>
    Public Enum OLEDropEffectConstants
        cc2OLEDropEffectScroll = &H80000000
        cc2OLEDropEffectNone = 0
        cc2OLEDropEffectCopy = 1
        cc2OLEDropEffectMove = 2
    End Enum

    <VB6Object("MSComCtl2.OrientationConstants")>
    Public Enum OrientationConstants
        cc2OrientationVertical = 0
        cc2OrientationHorizontal = 1
    End Enum

End Namespace

Namespace VBLibrary.MSFlexGridLib

    <VB6Object("MSFlexGridLib.BorderStyleSettings")>
    Public Enum BorderStyleSettings
        flexBorderNone = 0
        flexBorderSingle = 1
    End Enum

    <VB6Object("MSFlexGridLib.FillStyleSettings")>
    Public Enum FillStyleSettings
        flexFillSingle = 0
        flexFillRepeat = 1
    End Enum

    <VB6Object("MSFlexGridLib.MousePointerSettings")>
    Public Enum MousePointerSettings
        flexDefault = 0
        flexArrow = 1
        flexCross = 2
        flexIBeam = 3
        flexIcon = 4
        flexSize = 5
        flexSizeNESW = 6
        flexSizeNS = 7
        flexSizeNWSE = 8
        flexSizeEW = 9
        flexUpArrow = 10
        flexHourglass = 11
        flexNoDrop = 12
        flexArrowHourGlass = 13
        flexArrowQuestion = 14
        flexSizeAll = 15
        flexCustom = 99
    End Enum

    <VB6Object("MSFlexGridLib.ScrollBarsSettings")>
    Public Enum ScrollBarsSettings
        flexScrollBarNone = 0
        flexScrollBarHorizontal = 1
        flexScrollBarVertical = 2
        flexScrollBarBoth = 3
    End Enum

End Namespace
