' Updater for elements added while this add-in is the active one in a project document. It first
' unjoins each new element's geometry. Then, for walls whose type is listed as a finish layer, it
' stops the wall from auto-joining at either end. Modified and deleted elements are ignored.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB

Public Class ElementUpdater
    Implements Autodesk.Revit.DB.IUpdater

    Private Shared m_Index As Integer = 1
    Private Shared m_elemIds_1 As List(Of Autodesk.Revit.DB.ElementId)
    Private Shared m_elemIds_2 As List(Of Autodesk.Revit.DB.ElementId)
    Private Shared m_bUnjoin As Boolean = False

    Private Shared m_appId As Autodesk.Revit.DB.AddInId
    Private Shared m_updaterId As Autodesk.Revit.DB.UpdaterId

    Public Sub New(ByVal id As Autodesk.Revit.DB.AddInId)

        m_appId = id
        m_updaterId = New Autodesk.Revit.DB.UpdaterId(m_appId, New Guid("C1FB2A34-3000-43e9-AC85-C79746D7867F"))

    End Sub


    Public Sub Execute(ByVal data As Autodesk.Revit.DB.UpdaterData) Implements Autodesk.Revit.DB.IUpdater.Execute
        ' Only transactions run while this add-in is active are processed. m_appId holds the id
        ' given to the most recent constructor call.
        If data.GetDocument().Application.ActiveAddInId.GetGUID() <> m_appId.GetGUID() Then
            Exit Sub '需事务管理。否则将出现奇怪的现象。如：删除一些管段，却活动固定了管道附件，而不是删除管道附件
        End If
        Dim doc = data.GetDocument()
        '如不在内建模型资源库中的话
        If doc.IsFamilyDocument Then Exit Sub

        If data.GetAddedElementIds().Count <> 0 Then
            For Each addedElemId As Autodesk.Revit.DB.ElementId In data.GetAddedElementIds()
                Dim addedElem As Autodesk.Revit.DB.Element = doc.GetElement(addedElemId)

                ' UnjoinGeometry runs for every added element, whatever its type, before the wall
                ' check.
                RevitVersionClass.UnjoinGeometry(doc, addedElem) '俩个完全重叠的组并时，再插入一个重叠构件，会自动在组中加入一个重叠的构件，本想禁止加入，但要求剪切（加入后一起剪切）
                If TypeOf addedElem Is Autodesk.Revit.DB.Wall Then
                    Dim addedWall As Wall = addedElem
                    Dim wallType As WallType = doc.GetElement(addedWall.GetTypeId)
                    '饰面层的墙，取消自动连接墙
                    Dim combineName As String = RevitDBOClass.GetPropertyValue(wallType, "gzNameFullPath", doc)
                    If RevitDBOClass.m_DecorateClassNames.Contains(combineName) Then
                        ' Ends 0 and 1 are the wall's two ends. Each is disabled only if joining
                        ' is currently allowed, and any exception is swallowed so the loop goes on
                        ' with the next added element.
                        Try
                            If WallUtils.IsWallJoinAllowedAtEnd(addedWall, 0) = True Then WallUtils.DisallowWallJoinAtEnd(addedWall, 0)
                            If WallUtils.IsWallJoinAllowedAtEnd(addedWall, 1) = True Then WallUtils.DisallowWallJoinAtEnd(addedWall, 1)
                        Catch ex As Exception
                        End Try
                    End If

                End If
            Next
        Else

        End If

    End Sub

    Public Function GetAdditionalInformation() As String Implements Autodesk.Revit.DB.IUpdater.GetAdditionalInformation
        Return "AdditionalInformation"
    End Function

    Public Function GetChangePriority() As Autodesk.Revit.DB.ChangePriority Implements Autodesk.Revit.DB.IUpdater.GetChangePriority
        Return Autodesk.Revit.DB.ChangePriority.Annotations
    End Function

    Public Function GetUpdaterId() As Autodesk.Revit.DB.UpdaterId Implements Autodesk.Revit.DB.IUpdater.GetUpdaterId
        Return m_updaterId
    End Function

    Public Function GetUpdaterName() As String Implements Autodesk.Revit.DB.IUpdater.GetUpdaterName
        Return "单线并体"
    End Function

End Class
