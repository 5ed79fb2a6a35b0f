Imports Autodesk.Revit.DB

Partial Public Class LineUpdater
    ''' <summary>
    ''' Keeps the shared id list in step with the document: deleted ids leave it, added ids join it.
    ''' </summary>
    Public Sub Execute(ByVal data As UpdaterData) Implements IUpdater.Execute
        For Each id As ElementId In data.GetDeletedElementIds()
            m_LineIds.Remove(id)
        Next
        For Each id As ElementId In data.GetAddedElementIds()
            If Not m_LineIds.Contains(id) Then m_LineIds.Add(id)
        Next
    End Sub
End Class
