' Defines plain data carriers for metrics and metric filters, plus a shared facade for runtime
' switches. MetricInfo and MetricsFilter store their constructor arguments in public fields and
' display as their Title. MigrationFixes forwards each query to VBLibrary.DebugHelpers and adds
' only a debugger check for SingleThreaded.
Imports System.ComponentModel
Imports VBLibrary

'This file contains VBMigration-specific declarations

Public Class MetricInfo
  Public Description As String = ""
  Public IsPercentage As Boolean
  Public Name As String = ""
  Public Scope As String = ""
  Public Title As String = ""

  ''' <summary>
  ''' The "" field initializers run first, then these assignments overwrite them, so a Nothing
  ''' argument leaves that field Nothing.
  ''' </summary>
  Public Sub New(name As String, title As String, description As String, scope As String, isPercentage As Boolean)
    Me.Name = name
    Me.Description = description
    Me.Scope = scope
    Me.Title = title
    Me.IsPercentage = isPercentage
  End Sub

  Public Overrides Function ToString() As String
    Return Title
  End Function
End Class

Public Class MetricsFilter
  Public ReadOnly Filter As String
  Public ReadOnly ShowGrid As Boolean
  Public ReadOnly TargetItemTypes As String
  Public ReadOnly Title As String

  ''' <summary>
  ''' When showGrid is omitted, the filter stores True.
  ''' </summary>
  Public Sub New(title As String, filter As String, targetItemTypes As String, Optional showGrid As Boolean = True)
    Me.Title = title
    Me.Filter = filter
    Me.TargetItemTypes = targetItemTypes
    Me.ShowGrid = showGrid
  End Sub

  Public Overrides Function ToString() As String
    Return Title
  End Function
End Class

Public Class MigrationFixes
  Public Shared Function TextFileEncoding(defaultValue As System.Text.Encoding) As System.Text.Encoding
    Return VBLibrary.DebugHelpers.TextFileEncoding(defaultValue)
  End Function

  Public Shared ReadOnly Property DeveloperMode As Boolean
    Get
      Return VBLibrary.DebugHelpers.DeveloperMode
    End Get
  End Property

  Public Shared ReadOnly Property SingleThreaded As Boolean
    Get
      ' OrElse short-circuits, so while a debugger is attached this returns True without calling
      ' ReadFixValue; otherwise the "SingleThreaded" fix value decides, with False as its default.
      Return System.Diagnostics.Debugger.IsAttached OrElse VBLibrary.DebugHelpers.ReadFixValue("SingleThreaded", False)
    End Get
  End Property

  Public Shared ReadOnly Property SplashScreen As Boolean
    Get
      Return VBLibrary.DebugHelpers.SplashScreen
    End Get
  End Property
End Class
