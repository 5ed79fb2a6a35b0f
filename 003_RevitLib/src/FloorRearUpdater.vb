' Updater that, for each modified element, reads the FLOOR_HEIGHTABOVELEVEL_PARAM value as a
' double. It also looks up each deleted id in the document. Neither loop writes anything to the
' model.
Imports Autodesk.Revit.DB

Public Class FloorRearUpdater : Implements IUpdater

    ''' <summary>
    ''' Shared, so each constructor call replaces the id returned by every instance.
    ''' </summary>
    Private Shared m_updaterId As UpdaterId
    Private Shared m_appId As AddInId

    Sub New(ByVal id As AddInId)
        m_appId = id
        m_updaterId = New UpdaterId(m_appId, New Guid("40721FA1-891C-4619-9B99-CB2EDA8EC081"))
    End Sub

    Public Sub Execute(ByVal data As UpdaterData) Implements IUpdater.Execute

        Dim RevitProjectDoc As Document = data.GetDocument

        '更改过的元素
        If data.GetModifiedElementIds().Count > 0 Then
            For Each tempElemId As ElementId In data.GetModifiedElementIds()
                Dim tempElem As Element = RevitProjectDoc.GetElement(tempElemId)
                ' The height is kept only in a local for the current loop pass.
                Dim tempHeight As Double = tempElem.get_Parameter(BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM).AsDouble
                Dim tempIndex As Integer = 0
            Next
        End If


        '删除的构件
        If data.GetDeletedElementIds().Count > 0 Then
            For Each tempElemId As ElementId In data.GetDeletedElementIds()
                Dim tempElem As Element = RevitProjectDoc.GetElement(tempElemId)
                ' The first deleted id that no longer resolves to an element ends Execute at once,
                ' so the remaining deleted ids are not visited.
                If tempElem Is Nothing Then
                    Exit Sub
                End If
                Dim tempIndex As Integer = 0
            Next
        End If


    End Sub

    Public Function GetAdditionalInformation() As String Implements IUpdater.GetAdditionalInformation
        ' The additional information and the updater name return the same fixed text.
        Return "FloorRearConfict"
    End Function

    Public Function GetChangePriority() As ChangePriority Implements IUpdater.GetChangePriority
        Return ChangePriority.Annotations
    End Function

    Public Function GetUpdaterId() As UpdaterId Implements IUpdater.GetUpdaterId
        Return m_updaterId
    End Function

    Public Function GetUpdaterName() As String Implements IUpdater.GetUpdaterName
        Return "FloorRearConfict"
    End Function
End Class
