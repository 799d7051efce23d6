Imports VBMigration.Parser

''' <summary>
''' Implemented by extendor classes, which create custom VBMigration functionality.
''' </summary>
Public Interface IVBMigrationExtender

    ''' <summary>
    ''' Called when the extender is connected.
    ''' </summary>
    ''' <param name="data">Extender data interface.</param>
    Sub Connect(data As ExtenderData)

    ''' <summary>
    ''' Called when a VBMigration operation completes.
    ''' </summary>
    ''' <param name="data">User data.</param>
    ''' <param name="info">Operation info.</param>
    Sub Notify(data As ExtenderData, info As OperationInfo)
End Interface
