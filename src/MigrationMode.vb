''' <summary>
''' Four modes with fixed values from 0 for On to 3 for Uncomment.
''' </summary>
Public Enum MigrationMode
    [On] = 0
    [Off] = 1
    Remarks = 2
    Uncomment = 3
End Enum
