Imports VBLibrary

Namespace MappingTypes

#Disable Warning IDE1006 ' Naming Styles

''' <summary>
''' These empty classes only carry a VB6Object attribute. It pairs a source library type name with
''' the type it is mapped to.
''' </summary>
<VB6Object("MSGrid.Grid", MappingType:=GetType(VB6MSFlexGrid))>
Public Class VB5MSGrid
End Class

''' <summary>
''' Each library's enums sit in their own class, so same-named enums such as BorderStyleConstants or
''' ClipBoardConstants can share this namespace.
''' </summary>
Public Class MSGrid
''' <summary>
''' The part of each attribute string before the dot matches the enclosing class name, here MSGrid,
''' and the part after it matches the enum name. Each nested enum therefore reads the same in code
''' as in its source string.
''' </summary>
<VB6Object("MSGrid.BorderStyleConstants", MappingType:=GetType(MSFlexGridLib.BorderStyleSettings))>
Public Enum BorderStyleConstants
   ''' <summary>
   ''' Names and values follow the source library's constants, so converted references match by name
   ''' and by value.
   ''' </summary>
   grdNone = 0
   ''' <summary>
   ''' Only 0 and 1 have names, but the language still lets any other Integer be cast to this enum;
   ''' such a value has no member name.
   ''' </summary>
   grdFixedSingle = 1
End Enum

''' <summary>
''' Each of the four MSGrid targets is named with Settings rather than Constants, so
''' FillStyleConstants pairs with FillStyleSettings.
''' </summary>
<VB6Object("MSGrid.FillStyleConstants", MappingType:=GetType(MSFlexGridLib.FillStyleSettings))>
Public Enum FillStyleConstants
   grdSingle = 0
   grdRepeat = 1
End Enum

''' <summary>
''' The members here are declared in value order from 0 to 15, and the MSWLess MousePointerConstants
''' below gives the same names the same values in alphabetical order.
''' </summary>
<VB6Object("MSGrid.MousePointerConstants", MappingType:=GetType(MSFlexGridLib.MousePointerSettings))>
Public Enum MousePointerConstants
   grdDefault = 0
   grdArrow = 1
   grdCross = 2
   grdIBeam = 3
   grdIcon = 4
   grdSize = 5
   grdSizeNESW = 6
   grdSizeNS = 7
   grdSizeNWSE = 8
   grdSizeEW = 9
   grdUpArrow = 10
   grdHourglass = 11
   grdNoDrop = 12
   grdArrowHourglass = 13
   grdArrowQuestion = 14
   grdSizeAll = 15
   ''' <summary>
   ''' The values are not contiguous: grdCustom follows 15, so code must not assume a 0 to 15 range.
   ''' </summary>
   grdCustom = 99
End Enum

''' <summary>
''' The source name is spelled ScrollbarsConstants with a lower-case b, while the target is
''' ScrollBarsSettings and the MSWLess source is ScrollBarsConstants. Keep this enum name and its
''' string in step.
''' </summary>
<VB6Object("MSGrid.ScrollbarsConstants", MappingType:=GetType(MSFlexGridLib.ScrollBarsSettings))>
Public Enum ScrollbarsConstants
   ''' <summary>
   ''' grdNone also exists in BorderStyleConstants with the same value; the enum name keeps them
   ''' apart.
   ''' </summary>
   grdNone = 0
   grdHorizontal = 1
   grdVertical = 2
   ''' <summary>
   ''' grdBoth is 3, which equals grdHorizontal Or grdVertical (1 Or 2), although the enum carries
   ''' no Flags attribute.
   ''' </summary>
   grdBoth = 3
End Enum
End Class

''' <summary>
''' The classes for ComCtl2, ComCtlLib, MSGrid and VBScript_RegExp_10 use the VB5 prefix, while the
''' MSWLess control classes further down use VB6WL.
''' </summary>
<VB6Object("ComCtl2.Animation", MappingType:=GetType(VB6Animation))>
Public Class VB5Animation
End Class

''' <summary>
''' The 2 suffix keeps this name apart from VB5DataObject, which maps ComCtlLib.DataObject to the
''' same target.
''' </summary>
<VB6Object("ComCtl2.DataObject", MappingType:=GetType(VB6DataObject))>
Public Class VB5DataObject2
End Class

''' <summary>
''' This class takes the 2 suffix for the same reason as VB5DataObject2: VB5DataObjectFiles already
''' maps ComCtlLib.DataObjectFiles to this target.
''' </summary>
<VB6Object("ComCtl2.DataObjectFiles", MappingType:=GetType(VB6DataObjectFiles))>
Public Class VB5DataObjectFiles2
End Class

<VB6Object("ComCtl2.UpDown", MappingType:=GetType(VB6UpDown))>
Public Class VB5UpDown
End Class

''' <summary>
''' Each ComCtl2 enum maps to a same-named enum in MSComCtl2, unlike the MSGrid group, whose targets
''' end in Settings.
''' </summary>
Public Class ComCtl2
<VB6Object("ComCtl2.AlignmentConstants", MappingType:=GetType(MSComCtl2.AlignmentConstants))>
Public Enum AlignmentConstants
   ''' <summary>
   ''' Members without explicit values are numbered from 0 in declaration order, so reordering them
   ''' changes their values.
   ''' </summary>
   cc2AlignmentLeft
   ''' <summary>
   ''' By that implicit numbering, cc2AlignmentRight is 1.
   ''' </summary>
   cc2AlignmentRight
End Enum

<VB6Object("ComCtl2.BackStyleConstants", MappingType:=GetType(MSComCtl2.BackStyleConstants))>
Public Enum BackStyleConstants
   ''' <summary>
   ''' Opaque is listed first but has the value 1, and Transparent has 0. Because the values are
   ''' explicit, declaration order does not set the numbers.
   ''' </summary>
   cc2BackstyleOpaque = &H1
   cc2BackstyleTransparent = &H0
End Enum

<VB6Object("ComCtl2.ClipBoardConstants", MappingType:=GetType(MSComCtl2.ClipBoardConstants))>
Public Enum ClipBoardConstants
   ''' <summary>
   ''' The clipboard format values are written in hex: &amp;HE and &amp;HF are 14 and 15. cc2CFText
   ''' comes last even though it has the smallest positive value.
   ''' </summary>
   cc2CFBitmap = &H2
   cc2CFDIB = &H8
   cc2CFEMetafile = &HE
   cc2CFFiles = &HF
   cc2CFMetafile = &H3
   cc2CFPalette = &H9
   ''' <summary>
   ''' &amp;HFFFFBF01 is an Integer literal in Visual Basic, so this value is negative.
   ''' </summary>
   cc2CFRTF = &HFFFFBF01
   cc2CFText = &H1
End Enum

<VB6Object("ComCtl2.DragOverConstants", MappingType:=GetType(MSComCtl2.DragOverConstants))>
Public Enum DragOverConstants
   ''' <summary>
   ''' Implicitly 0, 1 and 2 in this order.
   ''' </summary>
   cc2Enter
   cc2Leave
   cc2Over
End Enum

<VB6Object("ComCtl2.ErrorConstants", MappingType:=GetType(MSComCtl2.ErrorConstants))>
Public Enum ErrorConstants
   ''' <summary>
   ''' Every value here is explicit, so the order of members does not matter.
   ''' </summary>
   cc2AutoBuddyNotSet = 35756
   ''' <summary>
   ''' The list mixes hex literals, such as &amp;H34 (52) and &amp;H2A4 (676), with decimal values
   ''' from 35750 to 35789. Checked member by member, no two members share a value, so each value
   ''' maps back to exactly one name.
   ''' </summary>
   cc2BadFileNameOrNumber = &H34
   cc2BuddyNotASibling = 35760
   cc2CantStopAutoPlay = 35759
   cc2DataNotSetForFormat = &H2A4
   cc2DataObjectLocked = &H2A0
   cc2DateOutOfRange = 35773
   cc2DTPickerError = 35788
   cc2ErrorClosingVideo = 35758
   cc2ErrorDuringSet = 35751
   cc2ErrorOpeningVideo = 35752
   cc2ErrorPlayingVideo = 35753
   cc2ErrorStoppingVideo = 35757
   cc2ExpectedAnArgument = &H2A1
   cc2FileNotFound = &H35
   cc2FormatNotByteArray = &H2A3
   cc2GetNotSupported = &H18A
   ''' <summary>
   ''' At 35750, cc2InconsistentObject is the lowest of the decimal run, and the run has no members
   ''' from 35762 to 35769.
   ''' </summary>
   cc2InconsistentObject = 35750
   cc2InvalidMaxDate = 35771
   cc2InvalidMaxDateMin = 35774
   cc2InvalidMinDate = 35772
   cc2InvalidMinDateMax = 35775
   cc2InvalidObjectUse = &H1A9
   ''' <summary>
   ''' At 5, this is the smallest value in the enum.
   ''' </summary>
   cc2InvalidProcedureCall = &H5
   cc2InvalidPropertyValue = &H17C
   cc2InvalidRange = 35770
   cc2InvalidRowColTotal = 35777
   cc2InvalidRowColValue = 35776
   cc2MonthViewError = 35778
   cc2NoUpDownAsBuddy = 35761
   cc2NoValidBuddyCtl = 35754
   cc2NullValueNotAllowed = 35787
   cc2RecursiveOleDrag = &H2A2
   cc2ScrollValueOutOfRange = 35789
   cc2SetDayMultiSelectOn = 35779
   cc2SetDayOfWeekMultiSelectOn = 35780
   cc2SetMaxSelCountMultiSelectOff = 35784
   cc2SetMonthMultiSelectOn = 35781
   cc2SetNotSupported = &H17F
   cc2SetNotSupportedAtRuntime = &H17E
   cc2SetSelEndMultiSelectOff = 35785
   cc2SetSelStartMultiSelectOff = 35786
   cc2SetWeekMultiSelectOn = 35782
   cc2SetYearMultiSelectOn = 35783
   cc2VideoNotOpen = 35755
   cc2WrongClipboardFormat = &H1CD
End Enum

<VB6Object("ComCtl2.OLEDropConstants", MappingType:=GetType(MSComCtl2.OLEDropConstants))>
Public Enum OLEDropConstants
   ''' <summary>
   ''' Here Manual is 1 and None is 0, and ComCtl2 has no member with the value 2.
   ''' </summary>
   cc2OLEDropManual = 1
   cc2OLEDropNone = 0
End Enum

<VB6Object("ComCtl2.OLEDropEffectConstants", MappingType:=GetType(MSComCtl2.OLEDropEffectConstants))>
Public Enum OLEDropEffectConstants
   cc2OLEDropEffectCopy = 1
   cc2OLEDropEffectMove = 2
   cc2OLEDropEffectNone = 0
   ''' <summary>
   ''' &amp;H80000000 is an Integer literal, which makes it Int32.MinValue.
   ''' </summary>
   cc2OLEDropEffectScroll = &H80000000
End Enum

<VB6Object("ComCtl2.OrientationConstants", MappingType:=GetType(MSComCtl2.OrientationConstants))>
Public Enum OrientationConstants
   ''' <summary>
   ''' Horizontal is 1 and Vertical is 0, the reverse of declaration order, so code must use the
   ''' names rather than assume that the first member is 0.
   ''' </summary>
   cc2OrientationHorizontal = 1
   cc2OrientationVertical = 0
End Enum
End Class

''' <summary>
''' Each ComCtlLib class maps to a VB6-prefixed target with the same base name, such as Button to
''' VB6Button and ColumnHeaders to VB6ColumnHeaders.
''' </summary>
<VB6Object("ComCtlLib.Button", MappingType:=GetType(VB6Button))>
Public Class VB5Button
End Class

<VB6Object("ComCtlLib.Buttons", MappingType:=GetType(VB6Buttons))>
Public Class VB5Buttons
End Class

<VB6Object("ComCtlLib.ColumnHeader", MappingType:=GetType(VB6ColumnHeader))>
Public Class VB5ColumnHeader
End Class

<VB6Object("ComCtlLib.ColumnHeaders", MappingType:=GetType(VB6ColumnHeaders))>
Public Class VB5ColumnHeaders
End Class

''' <summary>
''' VB5DataObject2 and VB6WLDataObject share this target, so three source names resolve to
''' VB6DataObject.
''' </summary>
<VB6Object("ComCtlLib.DataObject", MappingType:=GetType(VB6DataObject))>
Public Class VB5DataObject
End Class

''' <summary>
''' VB5DataObjectFiles2 and VB6WLDataObjectFiles also map to VB6DataObjectFiles.
''' </summary>
<VB6Object("ComCtlLib.DataObjectFiles", MappingType:=GetType(VB6DataObjectFiles))>
Public Class VB5DataObjectFiles
End Class

<VB6Object("ComCtlLib.ImageList", MappingType:=GetType(VB6ImageList))>
Public Class VB5ImageList
End Class

''' <summary>
''' Most MSWLess enums map to VBRUN enums. The exceptions are AppearanceConstants and
''' BorderStyleConstants, which map to VB6-prefixed types, and ErrorConstants, which maps to
''' MSComctlLib.ErrorConstants.
''' </summary>
Public Class MSWLess
<VB6Object("MSWLess.AlignmentConstants", MappingType:=GetType(VBRUN.AlignmentConstants))>
Public Enum AlignmentConstants
   wlLeft = &H0
   wlRight = &H1
End Enum

''' <summary>
''' Both MSWLess alignment enums map to the same target enum.
''' </summary>
<VB6Object("MSWLess.AlignmentTextConstants", MappingType:=GetType(VBRUN.AlignmentConstants))>
Public Enum AlignmentTextConstants
   ''' <summary>
   ''' wlCenter (2) appears only in AlignmentTextConstants. wlLeftJustify and wlRightJustify reuse 0
   ''' and 1 from wlLeft and wlRight.
   ''' </summary>
   wlCenter = &H2
   wlLeftJustify = &H0
   wlRightJustify = &H1
End Enum

<VB6Object("MSWLess.AppearanceConstants", MappingType:=GetType(VB6AppearanceConstants))>
Public Enum AppearanceConstants
   ''' <summary>
   ''' wl3D is 1 and wlFlat is 0. Like most MSWLess enums, these members are explicit and listed
   ''' alphabetically rather than by value.
   ''' </summary>
   wl3D = &H1
   wlFlat = &H0
End Enum

<VB6Object("MSWLess.BorderStyleConstants", MappingType:=GetType(VB6BorderStyleConstants))>
Public Enum BorderStyleConstants
   wlFixedSingle = &H1
   wlNone = &H0
End Enum

<VB6Object("MSWLess.CheckValueConstants", MappingType:=GetType(VBRUN.CheckBoxConstants))>
Public Enum CheckValueConstants
   ''' <summary>
   ''' The three states are wlUnchecked 0, wlChecked 1 and wlGrayed 2, so code that treats this
   ''' value as a Boolean would lose wlGrayed.
   ''' </summary>
   wlChecked = &H1
   wlGrayed = &H2
   wlUnchecked = &H0
End Enum

<VB6Object("MSWLess.ClipBoardConstants", MappingType:=GetType(VBRUN.ClipBoardConstants))>
Public Enum ClipBoardConstants
   wlCFBitmap = &H2
   wlCFDIB = &H8
   wlCFEMetafile = &HE
   wlCFFiles = &HF
   wlCFMetafile = &H3
   wlCFPalette = &H9
   ''' <summary>
   ''' This is the same negative Integer literal as cc2CFRTF, and the two ClipBoardConstants enums
   ''' agree value for value on every member.
   ''' </summary>
   wlCFRTF = &HFFFFBF01
   wlCFText = &H1
End Enum

<VB6Object("MSWLess.DragOverConstants", MappingType:=GetType(VBRUN.DragOverConstants))>
Public Enum DragOverConstants
   ''' <summary>
   ''' Like the ComCtl2 DragOverConstants, these members take the implicit values 0, 1 and 2 in
   ''' declaration order.
   ''' </summary>
   wlEnter
   wlLeave
   wlOver
End Enum

''' <summary>
''' This enum targets MSComctlLib.ErrorConstants rather than MSComCtl2. Each name it shares with
''' ComCtl2.ErrorConstants, such as DataNotSetForFormat at &amp;H2A4, keeps the same hex value.
''' </summary>
<VB6Object("MSWLess.ErrorConstants", MappingType:=GetType(MSComctlLib.ErrorConstants))>
Public Enum ErrorConstants
   wlDataNotSetForFormat = &H2A4
   wlDataObjectLocked = &H2A0
   wlExpectedAnArgument = &H2A1
   wlFormatNotByteArray = &H2A3
   wlGetNotSupported = &H18A
   wlInvalidObjectUse = &H1A9
   wlInvalidPicture = &H1E1
   wlInvalidProcedureCall = &H5
   wlInvalidPropertyArrayIndex = &H17D
   wlInvalidPropertyValue = &H17C
   ''' <summary>
   ''' &amp;H7531 is 30001, the only value in this enum above &amp;H2A4.
   ''' </summary>
   wlMultiSelectStyleConflict = &H7531
   wlObjectVariableNotSet = &H5B
   wlOutOfMemory = &H7
   wlRecursiveOleDrag = &H2A2
   wlSetNotPermitted = &H183
   wlSetNotSupported = &H17F
   wlSetNotSupportedAtRuntime = &H17E
   wlTypeMismatch = &HD
   wlWrongClipboardFormat = &H1CD
End Enum

<VB6Object("MSWLess.MousePointerConstants", MappingType:=GetType(VBRUN.MousePointerConstants))>
Public Enum MousePointerConstants
   wlArrow = 1
   wlArrowHourglass = 13
   wlArrowQuestion = 14
   wlCross = 2
   ''' <summary>
   ''' &amp;H63 is 99, matching grdCustom, and wlSizeAll's &amp;HF is 15. The two
   ''' MousePointerConstants enums therefore agree member for member despite the mixed notation and
   ''' order.
   ''' </summary>
   wlCustom = &H63
   wlDefault = 0
   wlHourglass = 11
   wlIBeam = 3
   wlIcon = 4
   wlNoDrop = 12
   wlSize = 5
   wlSizeAll = &HF
   wlSizeEW = 9
   wlSizeNESW = 6
   wlSizeNS = 7
   wlSizeNWSE = 8
   wlUpArrow = 10
End Enum

<VB6Object("MSWLess.MultiSelectConstants", MappingType:=GetType(VBRUN.MultiSelectConstants))>
Public Enum MultiSelectConstants
   wlExtended = &H2
   wlNoMultiSelect = &H0
   wlSimple = &H1
End Enum

<VB6Object("MSWLess.OLEDragConstants", MappingType:=GetType(VBRUN.OLEDragConstants))>
Public Enum OLEDragConstants
   wlOLEDragAutomatic = &H1
   wlOLEDragManual = &H0
End Enum

<VB6Object("MSWLess.OLEDropConstants", MappingType:=GetType(VBRUN.OLEDropConstants))>
Public Enum OLEDropConstants
   ''' <summary>
   ''' wlOLEDropAutomatic (2) has no counterpart in ComCtl2.OLEDropConstants, so the value 2 has a
   ''' name only in this enum.
   ''' </summary>
   wlOLEDropAutomatic = &H2
   wlOLEDropManual = &H1
   wlOLEDropNone = &H0
End Enum

<VB6Object("MSWLess.OLEDropEffectConstants", MappingType:=GetType(VBRUN.OLEDropEffectConstants))>
Public Enum OLEDropEffectConstants
   wlOLEDropEffectCopy = &H1
   wlOLEDropEffectMove = &H2
   wlOLEDropEffectNone = &H0
   ''' <summary>
   ''' This value is the same Int32.MinValue as cc2OLEDropEffectScroll. Together with Copy 1 and
   ''' Move 2, the nonzero values occupy distinct bits, so combining them with Or gives no
   ''' collisions.
   ''' </summary>
   wlOLEDropEffectScroll = &H80000000
End Enum

<VB6Object("MSWLess.ScrollBarsConstants", MappingType:=GetType(VBRUN.ScrollBarConstants))>
Public Enum ScrollBarsConstants
   wlBoth = &H3
   wlHorizontal = &H1
   wlNoScrollBars = &H0
   wlVertical = &H2
End Enum

<VB6Object("MSWLess.StyleComboConstants", MappingType:=GetType(VBRUN.ComboBoxConstants))>
Public Enum StyleComboConstants
   ''' <summary>
   ''' By value the members run wlDropdownCombo 0, wlSimpleCombo 1 and wlDropdownList 2; they are
   ''' declared alphabetically.
   ''' </summary>
   wlDropdownCombo = &H0
   wlDropdownList = &H2
   wlSimpleCombo = &H1
End Enum

<VB6Object("MSWLess.StyleConstants", MappingType:=GetType(VBRUN.ButtonConstants))>
Public Enum StyleConstants
   wlGraphical = &H1
   wlStandard = &H0
End Enum

<VB6Object("MSWLess.StyleListConstants", MappingType:=GetType(VBRUN.ListBoxConstants))>
Public Enum StyleListConstants
   ''' <summary>
   ''' These two members start with wll, not wl, so references must spell wllCheckbox and
   ''' wllStandard exactly as written.
   ''' </summary>
   wllCheckbox = &H1
   wllStandard = &H0
End Enum
End Class

''' <summary>
''' Each MSWLess control class maps to a standard control target, such as WLCheck to VB6CheckBox and
''' WLCombo to VB6ComboBox.
''' </summary>
<VB6Object("MSWLess.WLCheck", MappingType:=GetType(VB6CheckBox))>
Public Class VB6WLCheck
End Class

<VB6Object("MSWLess.WLList***", MappingType:=GetType(VB6CheckedListBox))>
Public Class VB6WLCheckedList
End Class

<VB6Object("MSWLess.WLCombo", MappingType:=GetType(VB6ComboBox))>
Public Class VB6WLCombo
End Class

<VB6Object("MSWLess.WLCommand", MappingType:=GetType(VB6CommandButton))>
Public Class VB6WLCommand
End Class

''' <summary>
''' The same data object targets serve the ComCtl2, ComCtlLib and MSWLess names.
''' </summary>
<VB6Object("MSWLess.DataObject", MappingType:=GetType(VB6DataObject))>
Public Class VB6WLDataObject
End Class

<VB6Object("MSWLess.DataObjectFiles", MappingType:=GetType(VB6DataObjectFiles))>
Public Class VB6WLDataObjectFiles
End Class

<VB6Object("MSWLess.WLFrame", MappingType:=GetType(VB6Frame))>
Public Class VB6WLFrame
End Class

''' <summary>
''' Horizontal and vertical scroll bars map to separate targets, VB6HScrollBar and VB6VScrollBar.
''' </summary>
<VB6Object("MSWLess.WLHScroll", MappingType:=GetType(VB6HScrollBar))>
Public Class VB6WLHScroll
End Class

''' <summary>
''' MSWLess.WLList maps to VB6ListBox, while VB6WLCheckedList above maps to VB6CheckedListBox.
''' </summary>
<VB6Object("MSWLess.WLList", MappingType:=GetType(VB6ListBox))>
Public Class VB6WLList
End Class

<VB6Object("MSWLess.WLOption", MappingType:=GetType(VB6OptionButton))>
Public Class VB6WLOption
End Class

<VB6Object("MSWLess.WLText", MappingType:=GetType(VB6TextBox))>
Public Class VB6WLText
End Class

<VB6Object("MSWLess.WLVScroll", MappingType:=GetType(VB6VScrollBar))>
Public Class VB6WLVScroll
End Class

''' <summary>
''' The four VBScript_RegExp_10 classes, covering RegExp, Match, MatchCollection and SubMatches, map
''' the regular expression object model to VB6-prefixed targets.
''' </summary>
<VB6Object("VBScript_RegExp_10.Match", MappingType:=GetType(VB6Match))>
Public Class VB5Match
End Class

<VB6Object("VBScript_RegExp_10.MatchCollection", MappingType:=GetType(VB6MatchCollection))>
Public Class VB5MatchCollection
End Class

<VB6Object("VBScript_RegExp_10.RegExp", MappingType:=GetType(VB6RegExp))>
Public Class VB5RegExp
End Class

''' <summary>
''' The IDE1006 naming warning, disabled near the top, stays off until the Enable directive after
''' the namespace.
''' </summary>
<VB6Object("VBScript_RegExp_10.SubMatches", MappingType:=GetType(VB6SubMatches))>
Public Class VB5SubMatches
End Class

End Namespace

#Enable Warning IDE1006 ' Naming Styles
