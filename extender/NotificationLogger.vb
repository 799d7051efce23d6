Imports VBMigration

''' <summary>
''' An example extender: the engine loads it from the program's folder and it prints each
''' notification it receives, with the running count.
''' </summary>
<VBMigrationExtender("NotificationLogger", "Prints every notification of the conversion.")>
Public Class NotificationLogger
    Implements IVBMigrationExtender

    Private _count As Integer

    Public Sub Connect(data As ExtenderData) Implements IVBMigrationExtender.Connect
        Console.WriteLine("[{0}] connected", data.Name)
    End Sub

    Public Sub Notify(data As ExtenderData, info As OperationInfo) Implements IVBMigrationExtender.Notify
        _count += 1
        Dim target = If(info.ProjectItem IsNot Nothing, info.ProjectItem.Name, If(info.Project IsNot Nothing, info.Project.Name, ""))
        Console.WriteLine("[{0}] #{1} {2} {3}", data.Name, _count, info.Operation, target)
    End Sub
End Class
