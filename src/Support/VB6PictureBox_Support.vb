' Delegates to ProcessScaleMode for the component and emits no initialization code of its own,
' returning an empty string.
Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6PictureBox))>
Public Class VB6PictureBox_Support
    Inherits VB6ControlSupportBase

    ' -----------------------
    ' Supported control
    ' -----------------------
    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        ProcessScaleMode(info)
        Return String.Empty
    End Function

End Class

End Namespace
