Public Class ElementClass
    Public m_doc As Autodesk.Revit.DB.Document
    Private m_app As Autodesk.Revit.ApplicationServices.Application = Nothing

    Public Sub AddDoor(ByVal hostWall As Autodesk.Revit.DB.Wall)

    End Sub

    Public Sub CreateWalls()

    End Sub

    Public Function IdentifyElement(ByVal elem As Autodesk.Revit.DB.Element) As String
        Dim elemid As String = ""
        If TypeOf elem Is Autodesk.Revit.DB.Wall Then
            elemid = "WALL"
        ElseIf TypeOf elem Is Autodesk.Revit.DB.Floor Then
            elemid = "FLOOR"
        ElseIf TypeOf elem Is Autodesk.Revit.DB.RoofBase Then
            elemid = "ROOF"
        ElseIf TypeOf elem Is Autodesk.Revit.DB.FamilyInstance Then
            If elem.Category.Id.IntegerValue = Autodesk.Revit.DB.BuiltInCategory.OST_Doors Then
                elemid = "DOOR"
            ElseIf elem.Category.Id.IntegerValue = Autodesk.Revit.DB.BuiltInCategory.OST_Windows Then
                elemid = "WINDOW"
            ElseIf elem.Category.Id.IntegerValue = Autodesk.Revit.DB.BuiltInCategory.OST_Furniture Then
                elemid = "WALL FAMILY INSTANCE"
            Else
                elemid = "UNTRACED FAMILY INSTANCE"
            End If
        End If
        Return elemid
    End Function

    ''' <summary>
    ''' Places a column of columnType at origin on level1, spanning to level2 with the given
    ''' offsets, then rotates it in plan by angle. Returns Nothing if either level or the type is
    ''' missing or no instance is created. Must run inside an open transaction on the active
    ''' document.
    ''' </summary>
    Public Shared Function NewColumn(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, _
                                     ByVal columnType As Autodesk.Revit.DB.FamilySymbol, _
                                     ByVal origin As Autodesk.Revit.DB.XYZ, _
                                     ByVal angle As Double, _
                                     ByVal level1 As Autodesk.Revit.DB.Level, _
                                     ByVal level2 As Autodesk.Revit.DB.Level, _
                                     Optional ByVal offset1 As Double = 0, _
                                     Optional ByVal offset2 As Double = 0) As Autodesk.Revit.DB.ElementId

        If level1 Is Nothing OrElse level2 Is Nothing Then
            Return Nothing
        End If

        'must have a column type to create a adapted group
        If columnType Is Nothing Then
            Return Nothing
        End If

        'get the active document
        Dim activeDoc As Autodesk.Revit.DB.Document = commandData.Application.ActiveUIDocument.Document
        'active a document creation object
        Dim docCreator As Autodesk.Revit.Creation.Document = activeDoc.Create

        'creating a new instance of column type by providing the origin and base level
        Dim column As Autodesk.Revit.DB.FamilyInstance = Nothing
        If columnType IsNot Nothing Then
            ' A family symbol must be active before an instance of it can be placed.
            If Not columnType.IsActive Then
                columnType.Activate()
            End If
            column = docCreator.NewFamilyInstance(origin, columnType, level1, Autodesk.Revit.DB.Structure.StructuralType.Column)
        End If

        If column Is Nothing Then Return Nothing
        ' A family may not expose some of these parameters, so each one is set only when it is
        ' found.
        Dim BaseLevelParam As Autodesk.Revit.DB.Parameter = column.Parameter(Autodesk.Revit.DB.BuiltInParameter.FAMILY_BASE_LEVEL_PARAM)
        Dim TopLevelParam As Autodesk.Revit.DB.Parameter = column.Parameter(Autodesk.Revit.DB.BuiltInParameter.FAMILY_TOP_LEVEL_PARAM)
        Dim BaseOffsetParam As Autodesk.Revit.DB.Parameter = column.Parameter(Autodesk.Revit.DB.BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM)
        Dim TopOffsetParam As Autodesk.Revit.DB.Parameter = column.Parameter(Autodesk.Revit.DB.BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM)

        'setting the base level of the column
        If BaseLevelParam IsNot Nothing Then
            ' Setting the base level again keeps it tied to level1 even if placement chose
            ' otherwise.
            BaseLevelParam.Set(level1.Id)
        End If

        'setting the offset of the column
        If BaseOffsetParam IsNot Nothing Then
            ' Offsets are in Revit internal units (feet), measured from the base and top levels.
            BaseOffsetParam.Set(offset1)
        End If

        'setting the top level of the column
        If TopLevelParam IsNot Nothing Then
            TopLevelParam.Set(level2.Id)
        End If

        'setting the top offset of the column
        If TopOffsetParam IsNot Nothing Then
            TopOffsetParam.Set(offset2)
        End If

        ' Exact comparison: any nonzero angle in radians, however small, triggers a rotation.
        If Not angle.Equals(0.0) Then
            'new point at the same location as the existing point
            Dim pt1 As Autodesk.Revit.DB.XYZ = New Autodesk.Revit.DB.XYZ(origin.X, origin.Y, 0)
            'new point at the same location as the existing point but
            'higher on the z-axis
            Dim pt2 As Autodesk.Revit.DB.XYZ = New Autodesk.Revit.DB.XYZ(origin.X, origin.Y, 10)
            'creating line which passes throught the above two points
            Dim axis As Autodesk.Revit.DB.Line = Autodesk.Revit.DB.Line.CreateBound(pt1, pt2)
            'creating the rotation by passing in the doc, column id, the axis
            'and the vertical angle
            Autodesk.Revit.DB.ElementTransformUtils.RotateElement(activeDoc, column.Id, axis, angle)
        End If

        Return column.Id

    End Function

End Class
