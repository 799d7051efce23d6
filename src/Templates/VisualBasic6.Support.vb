Imports System.Runtime.InteropServices

' Project-wide support code for the code converted from VB6

Friend Module VisualBasic6_Support

    Sub New()
%EnsureComponentInitialization%
    End Sub

    ' The VB6 Printer object of this project
    Private m_Printer6 As VB6Printer%PrinterSuffix%

    Public Property Printer6() As VB6Printer%PrinterSuffix%
        Get
            If m_Printer6 Is Nothing Then m_Printer6 = New VB6Printer%PrinterSuffix%()
            Return m_Printer6
        End Get
        Set(ByVal value As VB6Printer%PrinterSuffix%)
            m_Printer6 = value
        End Set
    End Property

#Region "Global class instances"
%DefaultGlobalInstances%
#End Region

#Region "DataEnvironment instances"
%DataEnvironments%
#End Region

End Module

#Region "Fixed-length string types"
%FixedLengthStringTypes%
#End Region
