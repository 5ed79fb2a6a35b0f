' Holds one floor's elevation, name, number and Revit element id in public fields.
Imports Autodesk.Revit.DB

Public Class FloorDefinition
    Public mElevation As Double
    Public mName As String
    Public Number As String
    Public mElementId As ElementId
    Sub New()
        Number = Nothing
    End Sub
    ''' <summary>
    ''' Returns every field to the same values a newly constructed instance has.
    ''' </summary>
    Public Sub clear()
        mElevation = 0
        mName = Nothing
        Number = Nothing
        mElementId = Nothing
    End Sub
End Class
