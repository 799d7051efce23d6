''' <summary>
''' Every member has an explicit value, 0 through 62 without gaps, so a metric keeps its number if
''' members are reordered; add new metrics after 62.
''' </summary>
Public Enum CodeMetric
    ''' <summary>
    ''' None is 0, the default of an unassigned CodeMetric, and stands for no metric.
    ''' </summary>
    None                             = 0
    ''' <summary>
    ''' The first real metric takes 1, right after None, so code can test a value against zero to
    ''' tell whether any metric was set.
    ''' </summary>
    TotalChars                       = 1
    TotalLines                       = 2
    EmptyLines                       = 3
    RemarkLines                      = 4
    CodeLines                        = 5
    RemarkChars                      = 6
    CodeChars                        = 7
    Pragmas                          = 8
    Remarks                          = 9
    CodeStatements                   = 10
    ''' <summary>
    ''' Values 21 through 25 run without gaps, so a range check such as value &gt;= 21 And value
    ''' &lt;= 25 picks exactly Gotos through Resumes.
    ''' </summary>
    RemarkToCodeLinesRatio           = 11
    RemarkToCodeCharsRatio           = 12
    ''' <summary>
    ''' Members 11 through 13 are numbered just like the counts around them; the enum holds no unit
    ''' or data type for the figure it labels.
    ''' </summary>
    AverageCodeLineLength            = 13
    Parameters                       = 14
    LocalVariables                   = 15
    ImplicitLocalVariables           = 16
    VariantVariables                 = 17
    ''' <summary>
    ''' Because the value is written out, converting the Integer 28 back with CType gives
    ''' CyclomaticIndex no matter where this line sits in the enum.
    ''' </summary>
    FixedLengthVariables             = 18
    AutoInstancingVariables          = 19
    NonZeroBoundArrayVariables       = 20
    Gotos                            = 21
    Gosubs                           = 22
    OnGotosAndGosubs                 = 23
    OnErrors                         = 24
    Resumes                          = 25
    FileOperations                   = 26
    ExitPoints                       = 27
    CyclomaticIndex                  = 28
    NestingLevel                     = 29
    FileSize                         = 30
    IfDirectives                     = 31
    Fields                           = 32
    PublicFields                     = 33
    Properties                       = 34
    PublicProperties                 = 35
    Methods                          = 36
    PublicMethods                    = 37
    ''' <summary>
    ''' No underlying type is declared, so the enum is backed by Integer.
    ''' </summary>
    Events                           = 38
    Declares                         = 39
    GlobalVariables                  = 40
    Enums                            = 41
    EnumItems                        = 42
    Udts                             = 43
    UdtItems                         = 44
    Controls                         = 45
    ControlArrays                    = 46
    UnsupportedControls              = 47
    ProjectItems                     = 48
    Forms                            = 49
    Modules                          = 50
    Classes                          = 51
    UserControls                     = 52
    DataEnvironments                 = 53
    PropertyPages                    = 54
    UserDocuments                    = 55
    Interfaces                       = 56
    ComClasses                       = 57
    CollectionClasses                = 58
    DisposableClasses                = 59
    MtsClasses                       = 60
    ''' <summary>
    ''' Converting an Integer above 62 to CodeMetric does not throw, and the result matches no named
    ''' member, so its ToString shows only the digits and [Enum].IsDefined is needed to reject it.
    ''' </summary>
    SerializableClasses              = 61
    ''' <summary>
    ''' The last value is 62, so the enum holds 63 members including None.
    ''' </summary>
    ProjectItemsWithOptionExplicitOff = 62
End Enum
