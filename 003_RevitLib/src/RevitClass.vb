Imports Autodesk.Revit.DB

''' <summary>
''' Shared Revit state and helpers: the cached floor list, the open-document flag, views, element
''' intersection and the ribbon tabs.
''' </summary>
Public Class RevitClass
    ''' <summary>
    ''' Floor list cache: GetRevitFloor returns it while it is not empty; ClearFloorLevels empties it.
    ''' </summary>
    Public Shared RevitFloorList As New List(Of FloorDefinition)

    ''' <summary>
    ''' While True, the exam add-in's document-opened handler leaves the opened model alone.
    ''' </summary>
    Public Shared IsOpenDoc As Boolean = False

    ''' <summary>
    ''' The isometric 3D view named name, made in its own transaction when the document has none;
    ''' Nothing when the document has no 3D view family type.
    ''' </summary>
    Public Shared Function Create3DView(doc As Document, name As String) As View3D
        For Each v As View3D In New FilteredElementCollector(doc).OfClass(GetType(View3D))
            If Not v.IsTemplate AndAlso v.Name = name Then Return v
        Next
        For Each vft As ViewFamilyType In New FilteredElementCollector(doc).OfClass(GetType(ViewFamilyType))
            If vft.ViewFamily <> ViewFamily.ThreeDimensional Then Continue For
            Dim tr As New Transaction(doc, "3D")
            tr.Start()
            Dim view = View3D.CreateIsometric(doc, vft.Id)
            view.Name = name
            tr.Commit()
            Return view
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' ents receives the elements of class type and category, other than element, whose solids
    ''' intersect element's.
    ''' </summary>
    Public Shared Sub GetElementByInteserct(doc As Document, type As Type, category As BuiltInCategory, element As Element, ByRef ents As IList(Of Element))
        ents = New List(Of Element)
        For Each e As Element In New FilteredElementCollector(doc).OfClass(type).OfCategory(category).WherePasses(New ElementIntersectsElementFilter(element))
            ents.Add(e)
        Next
    End Sub

    ''' <summary>
    ''' Enables or disables the ribbon tabs whose title is in tabNames.
    ''' </summary>
    Public Shared Sub IsEnabledRibbonItem(enable As Boolean, tabNames As List(Of String))
        For Each rt In Autodesk.Windows.ComponentManager.Ribbon.Tabs
            If tabNames.Contains(rt.Title) Then rt.IsEnabled = enable
        Next
    End Sub

    ''' <summary>
    ''' The title of the active ribbon tab, or "" when none is active.
    ''' </summary>
    Public Shared Function GetRibbonTabName() As String
        Dim rt = Autodesk.Windows.ComponentManager.Ribbon.ActiveTab
        If rt Is Nothing Then Return ""
        Return rt.Title
    End Function
End Class
