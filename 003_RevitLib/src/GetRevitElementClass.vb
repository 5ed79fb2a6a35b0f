Imports Autodesk.Revit.DB

''' <summary>
''' Element queries by extensible-storage schema.
''' </summary>
Public Class GetRevitElementClass
    ''' <summary>
    ''' Adds to eletypeList the element types, and to eleList the instances, that carry an entity of
    ''' the schema guidStr; a list passed as Nothing is created. An unknown schema adds nothing.
    ''' </summary>
    Public Shared Sub GetUpdateElementType(doc As Document, guidStr As String, className As String, ByRef eletypeList As List(Of Element), ByRef eleList As List(Of Element))
        If eletypeList Is Nothing Then eletypeList = New List(Of Element)
        If eleList Is Nothing Then eleList = New List(Of Element)
        Dim g As New Guid(guidStr)
        If ExtensibleStorage.Schema.Lookup(g) Is Nothing Then Return
        For Each e As Element In New FilteredElementCollector(doc).WhereElementIsElementType()
            If e.GetEntitySchemaGuids().Contains(g) Then eletypeList.Add(e)
        Next
        For Each e As Element In New FilteredElementCollector(doc).WhereElementIsNotElementType()
            If e.GetEntitySchemaGuids().Contains(g) Then eleList.Add(e)
        Next
    End Sub

    ''' <summary>
    ''' The element types that carry the schema of class className (as registered in
    ''' RevitDBOClass.m_GJGuidColl); empty when the class is unknown.
    ''' </summary>
    Public Shared Function GetElementType(doc As Document, className As String) As IList(Of Element)
        Dim types As New List(Of Element)
        If Not RevitDBOClass.m_GJGuidColl.Contains(className) Then Return types
        GetUpdateElementType(doc, RevitDBOClass.m_GJGuidColl(className).ToString(), className, types, Nothing)
        Return types
    End Function
End Class
