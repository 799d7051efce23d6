' Stand-in for the run-time support library of the migration product: only the members the engine and converted code name.
' Conversion warnings: the ID's low four bits give the kind (1 info, 2 to-do, 4 warning, 8 issue) and
' its range the category (see VBWarning.GetWarningCategory in the engine).
Option Strict On

Namespace VBLibrary

    ''' <summary>
    ''' Defines the numeric identifiers for conversion warnings and, in a class of string constants
    ''' that cannot be instantiated, a message text under the same member name as each identifier. A
    ''' caller can therefore pair an identifier with its text by name alone, for example
    ''' ConstVarNotUsed with "'{0}' is never used.". Only the "{n}" placeholders vary at run time,
    ''' filled from the arguments that come with the warning.
    ''' </summary>
    Public Enum VB6WarningID As Integer
        None = 0
        AddOverridesManually = &H102
        AssignmentToMe = &H114
        ByRefParameterInPropertyGet = &H124
        DeclareStatementIsNoLongerSupported = &H134
        DeclareToVBRuntimeIsNotSupported = &H148
        QuotedDeclareAliasChanges = &H154
        GosubCannotFindReturn = &H168
        GosubInsideSingleLineIf = &H178
        IgnoredClauseConverted = &H181
        LSetMayRequireModifications = &H194
        NotImplemented = &H1A8
        ParamArrayUnsupported = &H1B8
        PropGetHasBadParam = &H1C4
        PropLetHasBadParam = &H1D4
        PropSetLetDifferentArgName_2 = &H1E1
        PropSetLetDifferentVisibility_2 = &H1F4
        OptionalParameterValueMismatch = &H204
        ReservedNetName = &H214
        UserPropNoCompilerWonShadow_2 = &H224
        UnsupportedBinaryProperty = &H238
        UserCustomEventNoInterface_2 = &H244
        DefaultMemberNotSupportedForProperty = &H254
        PropertyReturnInferred = &H261
        ForEachFunctionNotSupported = &H278
        AddressOfNotSupported = &H288
        StaticLocalNotPreserved = &H294
        FontCantBeDeclaredWithEvents = &H2A4
        ConversionFailed = &H2B8
        TransformError = &H2C8
        ObsoleteError = &H2D8
        ReviewSkippedCode = &H2E2
        UserDocument = &H2F8
        UnsupportedInterface = &H308
        UnsupportedControlInstance = &H318
        ComplexUpgrade = &H322
        RemovingObjectControlMethods = &H331
        CreateSerializationMember = &H342
        CreateSerializationConstructor = &H352
        CloneNeedsFix_2 = &H362
        HasFixedArgs = &H374
        ParamsShadowVariableHidesOtherNames = &H384
        CodeIsUnreachable = &H504
        UnreachableCode = &H514
        PendingExitUnreachableCode = &H524
        ConstVarNotUsed = &H531
        ConstVarRemoved = &H541
        MethodUnused = &H551
        MethodRemoved = &H561
        ParamNotUsed = &H571
        DefaultTypeInferred = &H581
        DefaultTyped = &H591
        ImplicitlyTyped = &H5A1
        VariantBeingInitialized = &H5B1
        EraseCanBecomeByVal = &H5C1
        MergeNestedIf = &H5D1
        StringBuilderCandidate = &H5E1
        UnneededIntermediateAssignment = &H5F1
        PreferFixedStringInit = &H601
        ParameterAssignsDefault = &H612
        RemovedInitialize = &H621
        RemovedTerminate = &H631
        NeedGetDefaultMember = &H804
        NeedSetDefaultMember = &H814
        SameFormAndMemberName = &H824
        SameDataEnvironmentAndMemberName = &H834
        SpecialTypePassedByReference = &H844
        UserDefinedTypeAssignmentToVariant = &H854
        GDIObjectHasNoMember = &H864
        ResourceStringConverted = &H871
        ResourcePictureConverted = &H881
        ResourceDataConverted = &H891
        ResourceNotMigrated = &H8A4
        IconHasMultipleSizes = &H8B4
        InputBMayNotWork = &H1024
        LeftBMayNotWork = &H1044
        LenBMayNotWork = &H1054
        MidBMayNotWork = &H1064
        RightBMayNotWork = &H1074
        LoadPictureMayNotWork = &H1084
        SavePictureMayNotWork = &H1094
        VarPtrNotSupported = &H1118
        StrPtrNotSupported = &H1128
        ObjPtrNotSupported = &H1138
        CalendarNotSupported = &H1178
        MSG900_Conversion6 = &H1208
        DesignerFileFound = &H1304
        ManyResourceFilesFound = &H1314
        ReferenceToTempPIA = &H1324
        UnusedReference = &H1331
    End Enum

    ''' <summary>
    ''' One message template per VB6WarningID member, under the same name; "{n}" takes the
    ''' arguments the engine passes with that warning.
    ''' </summary>
    Public NotInheritable Class VB6WarningMessages
        Private Sub New()
        End Sub

        Public Const None As String = ""
        Public Const AddOverridesManually As String = "Add the Overrides keyword by hand where this member overrides a base member."
        Public Const AddressOfNotSupported As String = "AddressOf is supported only for Declare arguments."
        Public Const AssignmentToMe As String = "An assignment to Me is not supported in VB.NET."
        Public Const ByRefParameterInPropertyGet As String = "A ByRef parameter of a Property Get is passed ByVal in VB.NET."
        Public Const CalendarNotSupported As String = "The Calendar property is not supported."
        Public Const CloneNeedsFix_2 As String = "Check that cloning copies every member correctly."
        Public Const CodeIsUnreachable As String = "This code is unreachable."
        Public Const ComplexUpgrade As String = "This object needs a complex upgrade by hand."
        Public Const ConstVarNotUsed As String = "'{0}' is never used."
        Public Const ConstVarRemoved As String = "'{0}' was removed because it is never used."
        Public Const ConversionFailed As String = "The conversion of this member failed."
        Public Const CreateSerializationConstructor As String = "Create the serialization constructor of this class."
        Public Const CreateSerializationMember As String = "Create the serialization member of this class."
        Public Const DeclareStatementIsNoLongerSupported As String = "The Declare statement for '{0}' (alias '{1}') may need manual review."
        Public Const DeclareToVBRuntimeIsNotSupported As String = "A Declare into the VB6 runtime library is not supported."
        Public Const DefaultMemberNotSupportedForProperty As String = "A default member is not supported for this property."
        Public Const DefaultTyped As String = "'{0}' has no explicit type."
        Public Const DefaultTypeInferred As String = "The type of '{0}' was inferred."
        Public Const DesignerFileFound As String = "The item '{0}' has a designer file '{1}'."
        Public Const EraseCanBecomeByVal As String = "The parameter '{0}' could be passed ByVal."
        Public Const FontCantBeDeclaredWithEvents As String = "The font '{0}' cannot be declared WithEvents."
        Public Const ForEachFunctionNotSupported As String = "For Each over a function result is not supported."
        Public Const GDIObjectHasNoMember As String = "The graphic object '{0}' has no such member."
        Public Const GosubCannotFindReturn As String = "No Return statement was found for this GoSub."
        Public Const GosubInsideSingleLineIf As String = "GoSub inside a single-line If; check the jump to label '{0}'."
        Public Const HasFixedArgs As String = "The method '{0}' has fixed arguments."
        Public Const IconHasMultipleSizes As String = "The icon has several sizes; only one is used."
        Public Const IgnoredClauseConverted As String = "A clause that has no effect in VB.NET was converted."
        Public Const ImplicitlyTyped As String = "The variable '{0}' was declared implicitly."
        Public Const InputBMayNotWork As String = "InputB works on bytes and may not behave as in VB6."
        Public Const LeftBMayNotWork As String = "LeftB works on bytes and may not behave as in VB6."
        Public Const LenBMayNotWork As String = "LenB works on bytes and may not behave as in VB6."
        Public Const LoadPictureMayNotWork As String = "LoadPicture may not load every VB6 picture format."
        Public Const LSetMayRequireModifications As String = "LSet may need changes to work as in VB6."
        Public Const ManyResourceFilesFound As String = "More than one resource file was found; '{0}' is used."
        Public Const MergeNestedIf As String = "Nested If blocks could be merged ({0})."
        Public Const MethodRemoved As String = "The method '{0}' was removed because it is never used."
        Public Const MethodUnused As String = "The method '{0}' is never used."
        Public Const MidBMayNotWork As String = "MidB works on bytes and may not behave as in VB6."
        Public Const MSG900_Conversion6 As String = "The API '{0}' is used in a way that may not work with '{1}'."
        Public Const NeedGetDefaultMember As String = "The default member '{0}' must be read explicitly."
        Public Const NeedSetDefaultMember As String = "The default member '{0}' must be assigned explicitly."
        Public Const NotImplemented As String = "This statement is not supported: {0}"
        Public Const ObjPtrNotSupported As String = "ObjPtr is not supported."
        Public Const ObsoleteError As String = "The use of an obsolete member causes an error."
        Public Const OptionalParameterValueMismatch As String = "The default value of the optional parameter '{0}' differs between accessors."
        Public Const ParamArrayUnsupported As String = "The ParamArray parameter '{0}' is not supported in this context."
        Public Const ParameterAssignsDefault As String = "A parameter of this method is assigned its default value."
        Public Const ParamNotUsed As String = "The parameter '{0}' is never used."
        Public Const ParamsShadowVariableHidesOtherNames As String = "The parameter '{0}' hides another name."
        Public Const PendingExitUnreachableCode As String = "The code after this exit is unreachable."
        Public Const PreferFixedStringInit As String = "Prefer initializing the fixed-length string '{0}'."
        Public Const PropertyReturnInferred As String = "The type of property '{0}' was inferred."
        Public Const PropGetHasBadParam As String = "The parameter '{0}' of the property does not match the other accessors."
        Public Const PropLetHasBadParam As String = "The parameter '{0}' of the Property Let does not match the other accessors."
        Public Const PropSetLetDifferentArgName_2 As String = "The Property Set argument '{0}' is renamed to '{1}' as in the Property Let."
        Public Const PropSetLetDifferentVisibility_2 As String = "The Property Set and Property Let have different visibility."
        Public Const QuotedDeclareAliasChanges As String = "The alias of Declare '{0}' changes to '{1}'."
        Public Const ReferenceToTempPIA As String = "The reference '{0}' points to a temporary interop assembly."
        Public Const RemovedInitialize As String = "Class_Initialize '{0}' was moved to the constructor."
        Public Const RemovedTerminate As String = "Class_Terminate '{0}' was moved to the Finalize method."
        Public Const RemovingObjectControlMethods As String = "The ObjectControl methods were removed."
        Public Const ReservedNetName As String = "The name '{0}' is reserved in VB.NET."
        Public Const ResourceDataConverted As String = "A resource data item was converted."
        Public Const ResourceNotMigrated As String = "This resource was not migrated."
        Public Const ResourcePictureConverted As String = "A resource picture was converted."
        Public Const ResourceStringConverted As String = "A resource string was converted."
        Public Const ReviewSkippedCode As String = "Review the code that was skipped."
        Public Const RightBMayNotWork As String = "RightB works on bytes and may not behave as in VB6."
        Public Const SameDataEnvironmentAndMemberName As String = "A member has the same name as the DataEnvironment '{0}'."
        Public Const SameFormAndMemberName As String = "A member has the same name as the form '{0}'."
        Public Const SavePictureMayNotWork As String = "SavePicture may not save in the VB6 format."
        Public Const SpecialTypePassedByReference As String = "'{1}' is passed by reference through '{0}'."
        Public Const StaticLocalNotPreserved As String = "A Static local variable may not keep its value as in VB6."
        Public Const StringBuilderCandidate As String = "'{0}' could be a StringBuilder."
        Public Const StrPtrNotSupported As String = "StrPtr is not supported."
        Public Const TransformError As String = "An error occurred while transforming this code."
        Public Const UnneededIntermediateAssignment As String = "This intermediate assignment is not needed."
        Public Const UnreachableCode As String = "Unreachable code."
        Public Const UnsupportedBinaryProperty As String = "The binary property '{0}' is not supported."
        Public Const UnsupportedControlInstance As String = "The control '{0}' is not supported and was replaced by a placeholder."
        Public Const UnsupportedInterface As String = "This interface is not supported."
        Public Const UnusedReference As String = "The reference '{0}' is never used."
        Public Const UserCustomEventNoInterface_2 As String = "The property '{0}' in '{1}' has parameters and different accessor scopes."
        Public Const UserDefinedTypeAssignmentToVariant As String = "A user-defined type is assigned to a Variant."
        Public Const UserDocument As String = "UserDocument objects are not supported."
        Public Const UserPropNoCompilerWonShadow_2 As String = "The accessors of property '{0}' in '{1}' have different scopes."
        Public Const VariantBeingInitialized As String = "The Variant '{0}' is initialized here."
        Public Const VarPtrNotSupported As String = "VarPtr is not supported."
    End Class

End Namespace
