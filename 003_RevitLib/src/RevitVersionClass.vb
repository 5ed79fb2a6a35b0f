Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage

''' <summary>
''' Calls whose form differs between Revit versions, written for the version this build targets
''' (2022).
''' </summary>
Public Class RevitVersionClass
    ''' <summary>
    ''' Unjoins elem from every element its geometry is joined with.
    ''' </summary>
    Public Shared Sub UnjoinGeometry(doc As Document, elem As Element)
        For Each id As ElementId In JoinGeometryUtils.GetJoinedElements(doc, elem)
            JoinGeometryUtils.UnjoinGeometry(doc, elem, doc.GetElement(id))
        Next
    End Sub

    Public Shared Function RevitLinkTypeCreate(doc As Document, path As ModelPath, options As RevitLinkOptions) As ElementId
        Return RevitLinkType.Create(doc, path, options).ElementId
    End Function

    Public Shared Sub EraseSchemaAndAllEntities(doc As Document, schema As Schema)
        doc.EraseSchemaAndAllEntities(schema)
    End Sub

    Public Shared Function GetFamilySymbols(family As Family) As List(Of FamilySymbol)
        Dim result As New List(Of FamilySymbol)
        For Each id As ElementId In family.GetFamilySymbolIds()
            result.Add(family.Document.GetElement(id))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The parameter named name, or Nothing.
    ''' </summary>
    Public Shared Function GetElemParameter(elem As Element, name As String) As Parameter
        Return elem.LookupParameter(name)
    End Function

    Public Shared Function GetLevelPlaneReference(level As Level) As Reference
        Return level.GetPlaneReference()
    End Function

    ''' <summary>
    ''' Adds a length type parameter named name to the family document.
    ''' </summary>
    Public Shared Function AddParameter(name As String, familyDoc As Document) As FamilyParameter
        Return familyDoc.FamilyManager.AddParameter(name, BuiltInParameterGroup.PG_GEOMETRY, SpecTypeId.Length, False)
    End Function

    ''' <summary>
    ''' A text note of type textT at origin, width length, turned so its text runs along
    ''' rightDirection.
    ''' </summary>
    Public Shared Function NewTextNote(doc As Document, view As View, textT As TextNoteType, origin As XYZ, rightDirection As XYZ, upDirection As XYZ, length As Double, textAlign As TextAlignFlags, strText As String) As TextNote
        Dim opts As New TextNoteOptions(textT.Id)
        opts.Rotation = Math.Atan2(rightDirection.Y, rightDirection.X)
        If (textAlign And TextAlignFlags.TEF_ALIGN_CENTER) = TextAlignFlags.TEF_ALIGN_CENTER Then
            opts.HorizontalAlignment = HorizontalTextAlignment.Center
        ElseIf (textAlign And TextAlignFlags.TEF_ALIGN_RIGHT) = TextAlignFlags.TEF_ALIGN_RIGHT Then
            opts.HorizontalAlignment = HorizontalTextAlignment.Right
        Else
            opts.HorizontalAlignment = HorizontalTextAlignment.Left
        End If
        Return TextNote.Create(doc, view.Id, origin, length, strText, opts)
    End Function

    ''' <summary>
    ''' An opaque background masks what lies behind the region.
    ''' </summary>
    Public Shared Sub FilledRegionTypeBackground(sym As FilledRegionType, opaque As Boolean)
        sym.IsMasking = opaque
    End Sub

    Public Shared Sub FilledRegionTypeFillPatternId(sym As FilledRegionType, id As ElementId)
        sym.ForegroundPatternId = id
    End Sub

    Public Shared Sub FilledRegionTypeColor(sym As FilledRegionType, color As Color)
        sym.ForegroundPatternColor = color
    End Sub
End Class
