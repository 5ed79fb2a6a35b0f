''' <summary>
''' Four named value sets: transaction commit or rollback, plus ceiling, window and door data
''' members.
''' </summary>
Public Enum TransactionResult
    Commit
    Rollback
End Enum

Public Enum CeilingData
    Height
End Enum

Public Enum WindowData
    Height
    Width
    QtyofWindows
    Spacing
    FirstWin_Offset
End Enum

Public Enum DoorData
    HostIndex
    Height
    Width
    QtyofDoors
    [Sharing]
    FirstDoor_Offset
End Enum
