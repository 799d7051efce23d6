' Folds the four serial setting properties into a single Settings string of the form
' "baud,parity,data,stop" and removes the originals. It emits no code and returns Nothing.
' Out-of-range parity, data bits or stop bits fall back to 0, 8 and 0.
Imports VBMigration.Utilities
Imports VBLibrary

Namespace Support
<VB6ControlSupport(GetType(VB6MSComm))>
Public Class VB6MSComm_Support
    Inherits VB6ControlSupportBase

    ' -----------------------
    ' Supported control
    ' -----------------------
    Public Overrides Function GeneratePropertyCode(ByVal info As ControlSupportInfo) As String
        Dim commComp As VBComponent = info.Component
        Dim baudRate As Integer = commComp.GetPropertyValue("BaudRate", 9600)
        Dim paritySetting As Integer = commComp.GetPropertyValue("ParitySetting", 0)
        Dim dataBits As Integer = commComp.GetPropertyValue("DataBits", 8)
        Dim stopBits As Integer = commComp.GetPropertyValue("StopBits", 0)

        If (paritySetting < 0) OrElse (paritySetting > 4) Then paritySetting = 0
        If (dataBits < 4) OrElse (dataBits > 8) Then dataBits = 8
        If (stopBits < 0) OrElse (stopBits > 2) Then stopBits = 0

        ' ParitySetting picks a letter from "NOEMS" and StopBits indexes the array below. BaudRate
        ' 9600, ParitySetting 2, DataBits 7 and StopBits 1 therefore give "9600,E,7,1.5".
        Dim parityCode As String = "NOEMS".Substring(paritySetting, 1)

        Dim stopBitStrings() As String = New String() {"1", "1.5", "2"}
        Dim settingValue As String = String.Format("{0},{1},{2},{3}", baudRate, parityCode,
                                                                   dataBits, stopBitStrings(stopBits))
        commComp.SetProperty("Settings", settingValue)
        commComp.RemoveProperties(New String() {"BaudRate", "ParitySetting", "DataBits", "StopBits"})

        Return Nothing
    End Function

End Class
End Namespace
