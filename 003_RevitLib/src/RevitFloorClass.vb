''' <summary>
''' Floor (level) list helpers.
''' </summary>
Public Class RevitFloorClass
    ''' <summary>
    ''' Empties the cached floor list, so the next GetRevitFloor reads the levels again.
    ''' </summary>
    Public Shared Sub ClearFloorLevels()
        RevitClass.RevitFloorList.Clear()
    End Sub
End Class
