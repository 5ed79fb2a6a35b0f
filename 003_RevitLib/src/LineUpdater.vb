' Partial declaration of an updater whose add-in id and updater id are per instance rather than
' shared. The updater id is built from a fixed GUID. It also stores a list of line element ids
' handed in by whoever constructs it, alongside two public integer settings.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Partial Public Class LineUpdater
    Implements Autodesk.Revit.DB.IUpdater

    Private m_appId As Autodesk.Revit.DB.AddInId
    Private m_updaterId As Autodesk.Revit.DB.UpdaterId
    ''' <summary>
    ''' Public integers that start at 0 and -1; callers may change them directly.
    ''' </summary>
    Public m_bCloseLines As Integer = 0
    Public m_OneOrTwo As Integer = -1
    Private m_LineIds As List(Of Autodesk.Revit.DB.ElementId)


    Public Sub New(ByVal id As Autodesk.Revit.DB.AddInId, ByVal lineIds As List(Of Autodesk.Revit.DB.ElementId))
        ' The list reference is stored as given, so the constructor's caller and this updater
        ' share the same List object.
        m_LineIds = lineIds
        m_appId = id
        m_updaterId = New Autodesk.Revit.DB.UpdaterId(m_appId, New Guid("E605FCC3-F55E-41dd-91CD-B927AD125E81")) '自己设定一个GUID 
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
        Return "LineDistanceUpdater"
    End Function


End Class
