' Revit updater that keeps extensible-storage property entities and level settings in step with
' model changes, inside the transaction that triggered it. Execute goes through the added ids,
' then the modified ids, then checks for deletions. New family types get an entity chosen by
' family name. New instances either keep their own entity, with some values blanked, or take their
' type's entity. Modified instances are reconciled with their type's entity by schema GUID. Level
' changes and any deletion clear the floor list held by RevitFloorClass.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage


Public Class ElementParameterUpdater
    Implements Autodesk.Revit.DB.IUpdater

    ''' <summary>
    ''' Shared by all instances. While it is True, its starting value, level handling only clears
    ''' the floor list and never writes LEVEL_IS_STRUCTURAL. The level blocks raise it to True
    ''' around their own write and set it back to False, so once a caller sets it False it stays
    ''' False.
    ''' </summary>
    Public Shared m_bChangeLevelP As Boolean = True
    Private Shared m_appId As Autodesk.Revit.DB.AddInId
    ''' <summary>
    ''' Shared, so the last constructor call decides the id that GetUpdaterId returns for every
    ''' instance.
    ''' </summary>
    Private Shared m_updaterId As Autodesk.Revit.DB.UpdaterId
    Private m_CustomFamilys As String() = {"基础", "构造柱", "窗台", "过梁",
                                          "圈梁", "承台",
                                          "集水坑", "散水", "垫层", "坡道",
                                          "集水井", "土方工程"}

    Public Sub New(ByVal id As Autodesk.Revit.DB.AddInId)
        m_appId = id
        m_updaterId = New Autodesk.Revit.DB.UpdaterId(m_appId, New Guid("AE2A4B8D-0E99-42b9-9519-A37280167F80")) '自己设定一个GUID 
    End Sub


    Public Sub Execute(ByVal data As Autodesk.Revit.DB.UpdaterData) Implements Autodesk.Revit.DB.IUpdater.Execute
        Dim doc = data.GetDocument()

        ' Family documents are skipped entirely, so no added, modified or deleted handling runs
        ' there.
        If doc.IsFamilyDocument Then Exit Sub

        '添加元素
        If data.GetAddedElementIds().Count <> 0 Then
            For Each addedElemId As Autodesk.Revit.DB.ElementId In data.GetAddedElementIds()
                Dim addedElem As Autodesk.Revit.DB.Element = doc.GetElement(addedElemId)

                '族类型选择改变时
                If TypeOf addedElem Is FamilySymbol Then
                    ' A FamilySymbol is handled only in this branch and never reaches the instance
                    ' logic below.
                    Dim addedFamilySym As FamilySymbol = addedElem

                    Dim addedFamily As Family = addedFamilySym.Family

                    ' Matching is by exact family name. Families not listed, such as "圈梁" or "承台",
                    ' get no entity.
                    Select Case addedFamily.Name
                        Case "基础"
                            RevitDBOClass.AddProperty(addedElem, RevitDBOClass.GetEntity(EntityClassNameEnum.基础.ToString, doc, Nothing, ""))
                        Case "构造柱"
                            RevitDBOClass.AddProperty(addedElem, RevitDBOClass.GetEntity(EntityClassNameEnum.构造柱.ToString, doc, Nothing, ""))
                        Case "窗台"
                            RevitDBOClass.AddProperty(addedElem, RevitDBOClass.GetEntity(EntityClassNameEnum.窗台.ToString, doc, Nothing, ""))
                        Case "过梁"
                            RevitDBOClass.AddProperty(addedElem, RevitDBOClass.GetEntity(EntityClassNameEnum.过梁.ToString, doc, Nothing, ""))
                        ' Both names map to one entity class: a new type in family "土方工程" receives
                        ' the 集水井 entity, just like a "集水井" type.
                        Case "集水井", "土方工程"
                            RevitDBOClass.AddProperty(addedElem, RevitDBOClass.GetEntity(EntityClassNameEnum.集水井.ToString, doc, Nothing, ""))
                    End Select

                Else
                    ''改变坡度时，让坡度生效
                    If TypeOf addedElem Is Floor AndAlso addedElem.Category.Id.IntegerValue = BuiltInCategory.OST_Floors Then
                        ' Only elements that are both Floor and in OST_Floors get here. The
                        ' slope-arrow flag is written as 0 when the parameter exists.
                        Dim floorSlope As Parameter = CType(addedElem, Floor).get_Parameter(BuiltInParameter.FLOOR_HAS_SLOPE_ARROW)
                        If Not floorSlope Is Nothing Then
                            floorSlope.Set(0)
                        End If
                    ElseIf addedElem.Category.Id.IntegerValue = BuiltInCategory.OST_StructuralColumns OrElse addedElem.Category.Id.IntegerValue = BuiltInCategory.OST_Columns Then
                        '结构柱和柱，不可设置坡度
                        Dim floorSlope As Parameter = addedElem.get_Parameter(BuiltInParameter.FLOOR_HAS_SLOPE_ARROW)
                        ' Columns of either category get the same flag forced to 0 when they carry
                        ' it; other elements are left untouched.
                        If Not floorSlope Is Nothing Then
                            floorSlope.Set(0)
                        End If

                    ElseIf addedElem.Category.Id.IntegerValue = BuiltInCategory.OST_Levels Then
                        '更新楼层列表，再改变标高属性
                        RevitFloorClass.ClearFloorLevels()
                        '清空属性
                        RevitDBOClass.ClearProperty(addedElem)
                        If m_bChangeLevelP = True Then
                        Else
                            m_bChangeLevelP = True
                            Dim levelStructuralP As Parameter = addedElem.get_Parameter(BuiltInParameter.LEVEL_IS_STRUCTURAL)
                            If Not levelStructuralP Is Nothing Then
                                levelStructuralP.Set(0)
                            End If
                            m_bChangeLevelP = False
                        End If
                    End If

                    '判断构件是实例，还是族类型
                    Dim paramPropertyEntity As Entity = RevitDBOClass.GetPropertyEntity(addedElem)
                    '判断构件实例，是有有属性Entiity，构造柱等
                    If Not paramPropertyEntity Is Nothing Then
                        ' Every added non-type element reaches this point, including the floors,
                        ' columns and levels handled above. The full path is compared as one whole
                        ' string against fixed values.
                        Dim nameFullPath As String = RevitDBOClass.GetPropertyValue(addedElem, "gzNameFullPath", doc)
                        '原型修改为原位时
                        If nameFullPath = "原位/基础/基础/基础" OrElse nameFullPath = "原位/基础/构造柱连接/基础/构造柱连接/基础" OrElse nameFullPath = "原位/基础/构造柱连接/0/基础" OrElse nameFullPath = "原位/集水井/土方工程/集水井/土方工程/集水井" OrElse nameFullPath = "原位/墙/标准墙/墙/标准墙/墙" Then
                            ' For the listed paths the values are set to the empty string, so the
                            ' entity itself stays on the element.
                            RevitDBOClass.SetPropertyValue(addedElem, "gzaBH", "", doc)
                            RevitDBOClass.SetPropertyValue(addedElem, "ylgGJ", "", doc)
                            RevitDBOClass.SetPropertyValue(addedElem, "ylgFiaLength", "", doc)

                        End If
                        '土方工程
                        If nameFullPath = "原位/集水井/土方工程/集水井/土方工程/集水井" Then
                            ' The "土方工程" path also matched the list above, so such an element has
                            ' six values blanked: three there and three here.
                            RevitDBOClass.SetPropertyValue(addedElem, "HoleLength", "", doc)
                            RevitDBOClass.SetPropertyValue(addedElem, "HoleWidth", "", doc)
                            RevitDBOClass.SetPropertyValue(addedElem, "InstallAreaDepth", "", doc)
                        End If

                    Else '构件的族类型的entity
                        ' An instance without its own entity takes its type's entity. If the type
                        ' id, the type element or the type's entity is missing, nothing is written
                        ' for that element.
                        Dim elemTypeEntity As Entity
                        Dim typeId As ElementId = addedElem.GetTypeId
                        If typeId Is Nothing Then
                            Continue For
                        End If
                        Dim elemType As Element = doc.GetElement(typeId)
                        If elemType Is Nothing Then
                            Continue For
                        End If
                        elemTypeEntity = RevitDBOClass.GetPropertyEntity(elemType)
                        If elemTypeEntity Is Nothing Then
                            Continue For
                        End If
                        RevitDBOClass.AddProperty(addedElem, elemTypeEntity)
                    End If
                End If
            Next
        End If

        '修改的构件
        If data.GetModifiedElementIds().Count <> 0 Then
            For Each ModifiedElemId As Autodesk.Revit.DB.ElementId In data.GetModifiedElementIds()
                Dim ModifiedElem As Autodesk.Revit.DB.Element = doc.GetElement(ModifiedElemId)

                If TypeOf ModifiedElem Is Level Then
                    RevitFloorClass.ClearFloorLevels()
                    If m_bChangeLevelP Then
                    Else
                        m_bChangeLevelP = True
                        ' When the flag is open, the structural value is flipped: 1 becomes 0 and
                        ' 0 becomes 1, and any other value is left alone.
                        If ModifiedElem.get_Parameter(BuiltInParameter.LEVEL_IS_STRUCTURAL).AsInteger = 1 Then
                            ModifiedElem.get_Parameter(BuiltInParameter.LEVEL_IS_STRUCTURAL).Set(0)
                        ElseIf ModifiedElem.get_Parameter(BuiltInParameter.LEVEL_IS_STRUCTURAL).AsInteger = 0 Then
                            ModifiedElem.get_Parameter(BuiltInParameter.LEVEL_IS_STRUCTURAL).Set(1)
                        End If

                        m_bChangeLevelP = False
                    End If
                    ' A level needs no entity reconciling, so the next modified element follows.
                    Continue For
                End If


                Dim instEntity As Entity
                Dim typeEntity As Entity
                instEntity = RevitDBOClass.GetPropertyEntity(ModifiedElem)

                Dim elemTypeId As ElementId = ModifiedElem.GetTypeId
                If elemTypeId Is Nothing Then
                    Continue For
                End If
                Dim elemType As Element = doc.GetElement(elemTypeId)
                If elemType Is Nothing Then
                    Continue For
                End If
                typeEntity = RevitDBOClass.GetPropertyEntity(elemType)


                ' Reconciliation works as follows. If the type has no entity, the instance's
                ' entity is cleared. If only the type has one, it is added to the instance. If
                ' both exist with different SchemaGUIDs, the instance is cleared and then
                ' re-added. If both share a schema, nothing changes, so field values are not
                ' re-copied.
                If typeEntity Is Nothing Then
                    If Not instEntity Is Nothing Then
                        RevitDBOClass.ClearProperty(ModifiedElem)
                    End If
                Else
                    If instEntity Is Nothing Then
                        RevitDBOClass.AddProperty(ModifiedElem, typeEntity)
                    Else
                        ' Example: an instance holding schema A whose type now carries schema B
                        ' ends up with B only.
                        If Not instEntity.SchemaGUID = typeEntity.SchemaGUID Then
                            RevitDBOClass.ClearProperty(ModifiedElem)
                            RevitDBOClass.AddProperty(ModifiedElem, typeEntity)
                        End If
                    End If
                End If

            Next
        End If

        '删除构件
        If data.GetDeletedElementIds().Count <> 0 Then
            '更新楼层名称列表
            RevitFloorClass.ClearFloorLevels()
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
        Return "ElementParameterUpdater"
    End Function
End Class
