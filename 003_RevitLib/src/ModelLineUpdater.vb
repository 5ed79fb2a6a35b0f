' Updater that, when switched on through the shared IsActive flag, intercepts a newly added curve
' element. If the element is a ModelLine, it is passed to listeners through the ModelLineCreated
' event, and the element is then deleted. RegisterUpdater creates the shared instance and attaches
' the addition trigger. Listeners must subscribe to that instance, since it is the one Revit
' calls.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB

Public Class ModelLineUpdater
    Implements Autodesk.Revit.DB.IUpdater

    Private Shared m_appId As Autodesk.Revit.DB.AddInId = Nothing
    Private Shared m_updaterId As Autodesk.Revit.DB.UpdaterId
    Public Shared elementUpdater As ModelLineUpdater = Nothing

    Public Shared IsActive As Boolean = False


    ''' <summary>
    ''' Registered as non-optional (False). The trigger fires when any CurveElement is added,
    ''' wrapped in a one-item LogicalOrFilter.
    ''' </summary>
    Public Shared Sub RegisterUpdater(Id As AddInId)
        elementUpdater = New ModelLineUpdater(Id)
        UpdaterRegistry.RegisterUpdater(elementUpdater, False)

        Dim filter As ElementClassFilter = New ElementClassFilter(GetType(CurveElement))
        Dim filterList As List(Of ElementFilter) = New List(Of ElementFilter)
        filterList.Add(filter)

        Dim orFilter As LogicalOrFilter = New LogicalOrFilter(filterList)
        UpdaterRegistry.AddTrigger(elementUpdater.GetUpdaterId(), orFilter, Element.GetChangeTypeElementAddition())

    End Sub

    Public Event ModelLineCreated(ByVal modelLine As ModelLine)


    Public Sub New(ByVal id As Autodesk.Revit.DB.AddInId)

        m_appId = id
        m_updaterId = New Autodesk.Revit.DB.UpdaterId(m_appId, New Guid("59F5D4BB-B5EF-45b3-BE4D-D35B3D0AD70D"))

    End Sub

    Public Sub Execute(ByVal data As Autodesk.Revit.DB.UpdaterData) Implements Autodesk.Revit.DB.IUpdater.Execute

        ' IsActive starts False, so registration alone has no effect until some caller sets it
        ' True.
        If IsActive = False Then Exit Sub
        If data.GetDocument().Application.ActiveAddInId.GetGUID() <> m_appId.GetGUID() Then
            Exit Sub '需事务管理。否则将出现奇怪的现象。如：删除一些管段，却活动固定了管道附件，而不是删除管道附件
        End If

        Dim doc As Document = data.GetDocument()

        Dim ids As List(Of Autodesk.Revit.DB.ElementId) = data.GetAddedElementIds()

        If ids.Count = 0 Then Exit Sub
        ' Only the first added id is handled; other elements added in the same transaction stay in
        ' the model.
        Dim addedElement As Element = data.GetDocument().GetElement(ids(0))

        If TypeOf addedElement Is ModelLine Then
            Dim newModelLine As ModelLine = addedElement
            ' Handler exceptions are caught and discarded so the deletion below still runs.
            Try
                RaiseEvent ModelLineCreated(newModelLine)
            Catch ex As Exception

            End Try
        End If

        ' The first added element is deleted whether or not it is a ModelLine. For example, a new
        ' DetailCurve is removed without the event being raised.
        doc.Delete(addedElement.Id)

    End Sub

    Public Function GetUpdaterId() As Autodesk.Revit.DB.UpdaterId Implements Autodesk.Revit.DB.IUpdater.GetUpdaterId
        Return m_updaterId
    End Function

    Public Function GetChangePriority() As Autodesk.Revit.DB.ChangePriority Implements Autodesk.Revit.DB.IUpdater.GetChangePriority
        Return Autodesk.Revit.DB.ChangePriority.FloorsRoofsStructuralWalls
    End Function

    Public Function GetUpdaterName() As String Implements Autodesk.Revit.DB.IUpdater.GetUpdaterName
        Return "ModelLineUpdater"
    End Function

    Public Function GetAdditionalInformation() As String Implements Autodesk.Revit.DB.IUpdater.GetAdditionalInformation
        Return "Additional Information"
    End Function
End Class
