' Keeps per-element property data in Revit extensible storage, builds the schemas from class
' definitions in XML files, moves stored values from older class GUIDs to current ones, and reads
' and writes single values. It also derives floor numbers from levels. NewInitProPerties and
' InitProPerties_5D read the XML, fill the shared caches (GuidList, EntityCol, m_GJPropertyColl,
' m_Init5DEntity), attach entities to elements, and copy old values through GetProperties,
' AddProperty and SetPropertyValue. In this class GuidList is filled only by NewInitProPerties.
' Until it runs, GetCXEntitySG matches no schema, so the readers return empty results and the
' writers do nothing. Floor numbering flows from GetRevitFloor through GetNewRevitFloor,
' BiaoGaoLevelBind and SortFloorIndex.
Imports System.Xml
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Entity = Autodesk.Revit.DB.ExtensibleStorage.Entity
Public Class RevitDBOClass

    ''' <summary>
    ''' GUID returned by GetCXEntitySG when none of an element's schemas is listed in GuidList.
    ''' Every reader and writer here compares against it and treats it as "no property schema".
    ''' </summary>
    Public Shared m_DfGuid As Guid = New Guid(Module1.g_DfGuid)

    ''' <summary>
    ''' Lower-case GUID strings of the current class schemas, added from each ClassInfo "guid"
    ''' attribute in NewInitProPerties. GetCXEntitySG picks an element's property schema by
    ''' membership in this set.
    ''' </summary>
    Public Shared GuidList As New HashSet(Of String)


    ''' <summary>
    ''' Maps class name (ShortClass) to the Guid of its schema. Only the first GUID seen for a name
    ''' is kept.
    ''' </summary>
    Public Shared m_GJGuidColl As Collection = New Collection
    ''' <summary> 存储族类的guid及属性信息， 结构为 Dictionary(Of 族类型代码， Collection(Of 属性名， 属性值列表)) 
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared m_GJPropertyColl As New Dictionary(Of String, Collection)

    Public Shared m_WallClassNames() As String = {"WLI", "WLO", "WLIH", "WLOH", "WLIR", "WLOR", "BLK"}
    Public Shared m_BeamClassNames() As String = {"BMRC", "BMST", "BMPLD", "BMBLD", "CO", "BRC"}
    Public Shared m_OpeningClassNames() As String = {"D", "W", "PTI", "PTO", "PTH", "PTR"}
    Public Shared m_DecorateClassNames() As String = {"AT", "BRE", "ET", "PTT", "RFL", "SCT", "SED", "RFF", "SUM", "BMV", "DTF", "DTT", "OVHD", "FNPLG", "FNW", "PN", "LID", "RM"}
    ''' <summary>
    ''' Reset to False by both init routines. When True at the end of InitProPerties_5D, it triggers
    ''' the "update properties" dialog and sets m_bUpdateProperty_5D.
    ''' </summary>
    Private Shared m_bUpdateProperty As Boolean = False

    ''' <summary>
    ''' Cache of entities by class name, filled and overwritten by NewGetEntity. GetEntity returns
    ''' an entry from here without checking the GUID or properties passed to it.
    ''' </summary>
    Public Shared EntityCol As New Dictionary(Of String, Entity)

    ''' <summary>
    ''' First property collection recorded for each class name. Later calls for the same name do not
    ''' replace it.
    ''' </summary>
    Public Shared pColClassList As New Dictionary(Of String, Collection)

    ''' <summary>
    ''' First schema GUID recorded for each class name, stored upper-case.
    ''' </summary>
    Public Shared GuiDic As New Dictionary(Of String, String)

    Public Shared m_bUpdateProperty_5D As Boolean = False
    ''' <summary>
    ''' Per-field entities built by GetEntity5D, keyed by class name. Add5DProjectProperty reads the
    ''' entry keyed "定制".
    ''' </summary>
    Public Shared m_Init5DEntity As New Collection


    ''' <summary>
    ''' Builds a GUID string from the first three dash pieces of the project's UniqueId and the last
    ''' two pieces of guidStr. For example, project "11111111-2222-3333-4444-555555555555-0000000a"
    ''' and guidStr "aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee" give
    ''' "11111111-2222-3333-dddd-eeeeeeeeeeee". The same class GUID therefore maps to a different,
    ''' repeatable GUID in each project. Without project information the input is returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetNewGuid(doc As Document, guidStr As String) As String
        If doc.ProjectInformation Is Nothing Then Return guidStr
        Dim PjGUID As String = doc.ProjectInformation.UniqueId

        ' Each kept piece is followed by a dash, so after the third piece the string ends in "-"
        ' and is ready for the tail.
        Dim lits As List(Of String) = PjGUID.Split(New Char() {"-"c}).ToList
        Dim newGuidstr As String = ""
        For i As Integer = 0 To lits.Count - 1
            newGuidstr = newGuidstr + lits(i) + "-"
            If i = 2 Then Exit For
        Next
        lits = guidStr.Split(New Char() {"-"c}).ToList
        ' Appends the second-last and last pieces of guidStr with one dash between them. A guidStr
        ' with fewer than two pieces contributes fewer pieces.
        For i As Integer = lits.Count - 2 To lits.Count - 1
            newGuidstr = newGuidstr + lits(i)
            If i <> lits.Count - 1 Then newGuidstr = newGuidstr + "-"
            If i = lits.Count - 1 Then Exit For
        Next

        Return newGuidstr

    End Function

    ''' <summary>
    ''' Only empties the floor-level store kept by RevitFloorClass. The property caches are reset by
    ''' NewInitProPerties instead.
    ''' </summary>
    Public Shared Sub Init(doc As Document)

        RevitFloorClass.ClearFloorLevels()
    End Sub


#Region "2021.1.29"
    ''' <summary>
    ''' Returns the cached entity for ClassName when there is one, even if pCol or guidstr differ
    ''' from those it was built with. Otherwise it builds and caches a new one through NewGetEntity.
    ''' </summary>
    Public Shared Function GetEntity(ClassName As String, m_doc As Document, Optional pCol As Collection = Nothing, Optional guidstr As String = "") As Entity

        If EntityCol.ContainsKey(ClassName) Then
            Return EntityCol(ClassName)
        End If


        Return NewGetEntity(ClassName, m_doc, pCol, guidstr)


    End Function

    ''' <summary>
    ''' Records the first property collection and GUID seen for the class name, then builds a
    ''' single-map-field entity and stores it in EntityCol, replacing any earlier entry. The result
    ''' is Nothing if the schema could not be finished, and that Nothing is cached too.
    ''' </summary>
    Private Shared Function NewGetEntity(ClassName As String, m_doc As Document, pCol As Collection, guidstr As String) As Entity
        Dim newEntity As Entity = Nothing
        If Not pColClassList.ContainsKey(ClassName) Then
            pColClassList.Add(ClassName, pCol)
        End If


        ' Keeps the GUID in upper case, so later comparisons against GuiDic must ignore case or
        ' upper-case their input.
        If Not GuiDic.ContainsKey(ClassName) Then
            GuiDic.Add(ClassName, guidstr.ToUpper)
        End If

        ' The (doc, guidstr, pCol) argument order selects the overload that puts every property in
        ' one "ZGProperties" map. The other order creates one field per property.
        newEntity = NewSchemaBuilder(m_doc, guidstr, pCol)


        ' Removing first lets a rebuilt entity replace a stale one. Calling Add directly would
        ' throw on an existing key.
        If EntityCol.ContainsKey(ClassName) Then EntityCol.Remove(ClassName)
        EntityCol.Add(ClassName, newEntity)
        If EntityCol.ContainsKey(ClassName) Then
            newEntity = EntityCol(ClassName)
        End If
        Return newEntity
    End Function


    ''' <summary>
    ''' Builds a schema with one field per property, plus every field of any schema already
    ''' registered under the same GUID, so no existing field is dropped. Fields with valueType 2
    ''' become string-to-string maps and all others become simple strings. Leftover existing fields
    ''' are appended to the caller's propertys collection, so the caller sees the merged list
    ''' afterwards. Returns Nothing if Finish throws.
    ''' </summary>
    Public Shared Function NewSchemaBuilder(doc As Document, propertys As Collection, guidstr As String) As Entity

        Dim m_guid As New Guid(guidstr)

        Dim builder As New SchemaBuilder(m_guid)
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("TalneLia")

        ' Existing fields go in with empty values, keyed by field name, so a name that also
        ' appears in propertys can be removed below and is added only once.
        Dim EX_Schema As Schema = Schema.Lookup(m_guid)
        Dim existingProps As New Collection
        If EX_Schema IsNot Nothing Then
            For i As Integer = 0 To EX_Schema.ListFields.Count - 1
                If existingProps.Contains(EX_Schema.ListFields()(i).FieldName) Then
                    Continue For
                End If
                Dim m_prop As New PropertyData
                m_prop.propertyName = EX_Schema.ListFields()(i).FieldName
                m_prop.propertyValue = ""
                If EX_Schema.ListFields()(i).ContainerType = ContainerType.Map Then m_prop.valueType = 2

                existingProps.Add(m_prop, EX_Schema.ListFields()(i).FieldName)
            Next
        End If


        ' Each property passed in consumes its name from existingProps. Only fields that exist
        ' solely in the old schema remain afterwards.
        For Each prop As PropertyData In propertys
            If existingProps.Contains(prop.propertyName) Then
                existingProps.Remove(prop.propertyName)
            End If

            Dim fb As FieldBuilder = Nothing
            If prop.valueType = 2 Then

                fb = builder.AddMapField(prop.propertyName, GetType(String), GetType(String))
            Else

                fb = builder.AddSimpleField(prop.propertyName, GetType(String))
            End If

            fb.SetDocumentation("数据来源59")

        Next


        ' The leftovers are appended to propertys as well as added as fields, so the value loop
        ' below covers them. The second loop over existingProps sets the same empty values again.
        For Each prop As PropertyData In existingProps
            propertys.Add(prop)
            Dim fb As FieldBuilder = Nothing
            If prop.valueType = 2 Then

                fb = builder.AddMapField(prop.propertyName, GetType(String), GetType(String))
            Else

                fb = builder.AddSimpleField(prop.propertyName, GetType(String))
            End If

            fb.SetDocumentation("数据来源59")
        Next

        Dim mySchema As Schema = Nothing
        Try
            ' Any failure of Finish is reported to callers only as a Nothing result.
            mySchema = builder.Finish()
        Catch ex As Exception
            Return Nothing
        End Try

        Dim myEntity As Entity = New Entity(mySchema)

        ' Only simple fields get their default value. Map fields start as empty maps on the new
        ' entity.
        For Each prop As PropertyData In propertys
            Dim myField As Field = mySchema.GetField(prop.propertyName)
            If prop.valueType <> 2 Then

                myEntity.Set(Of String)(myField, prop.propertyValue)
            End If
        Next

        For Each prop As PropertyData In existingProps
            Dim myField As Field = mySchema.GetField(prop.propertyName)
            If prop.valueType <> 2 Then

                myEntity.Set(Of String)(myField, prop.propertyValue)
            End If
        Next

        Return myEntity

    End Function

    ''' <summary>
    ''' Builds a schema with a single "ZGProperties" map and places every property's value in it
    ''' under the property name. For duplicate names the first value wins. GetPropertyValue and
    ''' SetEntityValue fall back to this map whenever a name is not a field of its own.
    ''' </summary>
    Public Shared Function NewSchemaBuilder(doc As Document, guidstr As String, propertys As Collection) As Entity
        Dim m_guid As New Guid(guidstr)
        Dim builder As New SchemaBuilder(m_guid)
        builder.SetReadAccessLevel(AccessLevel.Public)
        builder.SetWriteAccessLevel(AccessLevel.Public)
        builder.SetSchemaName("LX")
        Dim fb1 As FieldBuilder = builder.AddMapField("ZGProperties", GetType(String), GetType(String))

        fb1.SetDocumentation("数据来源59")

        Dim mySchema As Schema = Nothing
        Try
            mySchema = builder.Finish()
        Catch ex As Exception
            Return Nothing
        End Try
        ' Default values from the definition become the entity's starting map. For example, a
        ' property "ZGCODE" with DefaultValue "X" starts as the entry ZGCODE→X.
        Dim dic1 As New Dictionary(Of String, String)
        For Each prop As PropertyData In propertys
            If Not dic1.ContainsKey(prop.propertyName) Then
                dic1.Add(prop.propertyName, prop.propertyValue)
            End If
        Next
        Dim myEntity As Entity = New Entity(mySchema)
        Dim field1 As Field = mySchema.GetField("ZGProperties")

        myEntity.Set(Of IDictionary(Of String, String))(field1, dic1)


        Return myEntity
    End Function

    ''' <summary>
    ''' Reads each instance's and type's properties stored under guidValue, records every element id
    ''' in listEleId, and files the lists by id under guidValue in dic. Null elements are skipped,
    ''' and a repeated id keeps its first list.
    ''' </summary>
    Private Shared Sub UpdateProperty(eleList As IList(Of Element), eleTypeList As IList(Of Element), guidValue As String, ByRef dic As Dictionary(Of String, Dictionary(Of ElementId, List(Of PropertyData))), ByRef listEleId As HashSet(Of ElementId))
        Dim listEle As List(Of Element) = New List(Of Element)
        If eleList IsNot Nothing AndAlso eleList.Count > 0 Then
            listEle.AddRange(eleList.ToList)
        End If
        If eleTypeList IsNot Nothing AndAlso eleTypeList.Count > 0 Then
            listEle.AddRange(eleTypeList.ToList)
        End If
        Dim dic1 As New Dictionary(Of ElementId, List(Of PropertyData))
        If listEle IsNot Nothing AndAlso listEle.Count > 0 Then
            For Each ele As Element In listEle
                If ele Is Nothing Then Continue For
                listEleId.Add(ele.Id)
                Dim doPropertList As List(Of PropertyData) = GetProperties(ele, guidValue)
                If Not dic1.ContainsKey(ele.Id) Then
                    dic1.Add(ele.Id, doPropertList)
                End If
            Next
        End If
        ' dic.Add throws if guidValue is already a key, so each GUID may pass through here once
        ' per dictionary.
        dic.Add(guidValue, dic1)

    End Sub

    '5D生成
    Public Shared Function GetEntity5D(ClassName As String, m_doc As Document, pCol As Collection, guidstr As String) As Entity
        ' Unlike NewGetEntity, this uses the per-field overload, so each property becomes its own
        ' schema field. The entity is cached under a non-empty class name only the first time;
        ' later calls still build and return a fresh entity.
        Dim newEntity As Entity = NewSchemaBuilder(m_doc, pCol, guidstr)

        If newEntity IsNot Nothing Then
            If ClassName = "" Then
            Else
                If Not m_Init5DEntity.Contains(ClassName) Then
                    m_Init5DEntity.Add(newEntity, ClassName)
                End If
            End If

        End If

        Return newEntity
    End Function
    ''' <summary>
    ''' Reads the properties each instance and type holds under guidValue, usually the old
    ''' ClassGuid, and files them by Element object in refdic. An element present in both lists
    ''' throws on the second Add. Nothing is added when both lists are empty or Nothing, and a
    ''' repeated guidValue throws at refdic.Add.
    ''' </summary>
    Private Shared Sub UpdatOldEntityGuid(eleList As IList(Of Element), eleTypeList As IList(Of Element), guidValue As String, ByRef refdic As Dictionary(Of String, Dictionary(Of Element, List(Of PropertyData))), propertys As Collection)
        Dim m_Propertys As New Collection
        For Each prop As PropertyData In propertys
            If Not m_Propertys.Contains(prop.propertyName) Then
                m_Propertys.Add(prop, prop.propertyName)
            End If
        Next


        ' Keyed by the Element itself rather than its id, so UpdataProject can write to it without
        ' looking it up again.
        Dim EleDic As New Dictionary(Of Element, List(Of PropertyData))

        If eleList IsNot Nothing AndAlso eleList.Count > 0 Then
            For Each ele As Element In eleList
                Dim doPropertList As List(Of PropertyData) = GetProperties(ele, guidValue)
                EleDic.Add(ele, doPropertList)
            Next
        End If

        If eleTypeList IsNot Nothing AndAlso eleTypeList.Count > 0 Then

            For Each eletype As Element In eleTypeList
                Dim doPropertList As List(Of PropertyData) = GetProperties(eletype, guidValue)
                EleDic.Add(eletype, doPropertList)
            Next

        End If
        ' Returning before the Add keeps empty GUID entries out of refdic. UpdataProject can then
        ' treat every key as having elements to migrate.
        If EleDic.Count = 0 Then Return
        refdic.Add(guidValue, EleDic)


    End Sub

    ''' <summary>
    ''' Reads the properties held under guidValue by the given instances and types and files them by
    ''' element id in dic under guidValue. The element loop can end the whole method early, so dic
    ''' gets nothing for this GUID.
    ''' </summary>
    Private Shared Sub UpdateProperty(eleList As IList(Of Element), eleTypeList As IList(Of Element), doc As Document, ClassName As String, guidValue As String, propertys As Collection, ByRef dic As Dictionary(Of String, Dictionary(Of ElementId, List(Of PropertyData))))

        Dim m_Propertys As New Collection
        Dim ElelPropertys As New Collection
        Dim dicEle As New List(Of Element)

        If eleList IsNot Nothing AndAlso eleList.Count > 0 Then
            dicEle.AddRange(eleList.ToList)
        End If

        If eleTypeList IsNot Nothing AndAlso eleTypeList.Count > 0 Then
            dicEle.AddRange(eleTypeList.ToList)
        End If

        ' With no elements, dic gets no entry for this GUID.
        If dicEle.Count = 0 Then Return

        If dicEle IsNot Nothing AndAlso dicEle.Count > 0 Then

            Dim EleDic As New Dictionary(Of ElementId, List(Of PropertyData))

            Dim bNewEntity As Boolean = False
            Dim m_Propertays As New Collection

            '将Schema对象中的属性加入到集合中
            For Each prop As PropertyData In propertys
                ' Indexes the class definition by property name so each stored name can be checked
                ' against it.
                If Not m_Propertays.Contains(prop.propertyName) Then
                    m_Propertays.Add(prop, prop.propertyName)
                End If
            Next

            For Each ele As Element In dicEle
                If ele Is Nothing Then Continue For
                Dim doPropertList As List(Of PropertyData) = GetProperties(ele, guidValue)

                ' bNewEntity ends True only if every stored name, checked in order, is found in
                ' the definition; the loop stops at the first name that is not. For an element
                ' with no stored properties the loop does not run, and the flag keeps its value
                ' from the previous element.
                For Each prop1 As PropertyData In doPropertList
                    bNewEntity = False
                    Dim prop2 As New PropertyData
                    If m_Propertays.Contains(prop1.propertyName) Then
                        prop2 = m_Propertays(prop1.propertyName)
                    End If

                    If prop1.propertyName = prop2.propertyName Then
                        bNewEntity = True

                    End If

                    If Not bNewEntity Then Exit For

                Next
                ' When an element's stored names all match the definition and their count equals
                ' the definition's count, the method returns at once. Elements collected before it
                ' are then not added to dic either.
                If doPropertList.Count = propertys.Count AndAlso bNewEntity Then Exit Sub


                For Each propr As PropertyData In doPropertList
                    Dim m_Prop As New PropertyData
                    If m_Propertays.Contains(propr.propertyName) Then
                        m_Prop = m_Propertays(propr.propertyName)

                    End If
                Next


                ' Duplicate ids keep the first property list.
                If Not EleDic.ContainsKey(ele.Id) Then
                    EleDic.Add(ele.Id, doPropertList)
                End If

            Next

            If EleDic.Count = 0 Then Exit Sub

            ' Throws if dic already holds guidValue.
            dic.Add(guidValue, EleDic)

        End If


    End Sub


    ''' <summary>
    ''' Reloads all class definitions from the XML at propertyXmlPath and rebuilds the caches. It
    ''' then copies values stored under a derived or old GUID onto entities of each class's current
    ''' GUID. Finally it erases the source schemas whose data was copied. Group types with no placed
    ''' group are deleted first, in their own transaction.
    ''' </summary>
    Public Shared Sub NewInitProPerties(doc As Document, propertyXmlPath As String)
        m_bUpdateProperty = False

        ' EntityCol, pColClassList and GuiDic are replaced so entities are rebuilt from this XML.
        ' m_GJPropertyColl and GuidList keep their earlier entries and only gain new ones below.
        m_GJGuidColl = New Collection
        EntityCol = New Dictionary(Of String, Entity)
        pColClassList = New Dictionary(Of String, Collection)
        GuiDic = New Dictionary(Of String, String)

        Dim nodeList As XmlNodeList
        Dim bUpdateOk As Boolean = False
        Dim newPropertyCollection As New Collection

        ' The same transaction object is started twice: once for the group-type cleanup and once
        ' for the copy and erase step.
        Dim NewTrans As New Transaction(doc, "test")


        '删除组类型
        Try
            NewTrans.Start()
            ' Starts with every group type and removes the type of each placed group, so only
            ' types without an instance reach doc.Delete.
            Dim tempID As List(Of ElementId) = (New FilteredElementCollector(doc)).OfClass(GetType(GroupType)).ToElementIds.ToList
            Dim ListGroup As List(Of Element) = (New FilteredElementCollector(doc)).OfClass(GetType(Group)).ToElements.ToList
            For Each item In ListGroup
                If tempID.Contains(item.GetTypeId) Then
                    tempID.Remove(item.GetTypeId)
                End If
            Next
            ' If the delete fails, the cleanup is rolled back and loading continues.
            doc.Delete(tempID)
            NewTrans.Commit()
        Catch ex As Exception
            NewTrans.RollBack()
        End Try

        Dim m_geoList As New Dictionary(Of String, EntityObjClass)
        Dim m_StrList As New Dictionary(Of String, String)
        Dim m_Dic As New Dictionary(Of String, Dictionary(Of ElementId, List(Of PropertyData)))
        Dim m_NewPro As New Collection
        Dim m_GeoList2 As New HashSet(Of ElementId)
        Dim m_CollectInEntity As New Dictionary(Of String, ProperDataClass)


        Dim GuidNewlist As New List(Of String)

        ' Each "ClassInfo" element describes one class: attributes ShortClass, ClassGuid and guid,
        ' and one child element per property.
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(propertyXmlPath)
        nodeList = xmlDoc.DocumentElement.GetElementsByTagName("ClassInfo")

        For i As Integer = 0 To nodeList.Count - 1
            Dim xmlnode As XmlNode = nodeList.Item(i)
            ' Definition of this class's properties, keyed by property name. The same collection
            ' is shared by the cache entries and by the copy step below.
            newPropertyCollection = CollectionAdd(xmlnode)

            Dim OldGuid As String = xmlnode.Attributes.GetNamedItem("ClassGuid").InnerText

            ' Both the old GUID and its project-derived form are collected. A schema with one of
            ' these GUIDs is erased, with all its entities, once its data has been copied.
            GuidNewlist.Add(OldGuid)

            ' The project-derived form of the old ClassGuid, as produced by GetNewGuid.
            Dim guidValue As String = GetNewGuid(doc, OldGuid)

            GuidNewlist.Add(guidValue)

            Dim guidstr As String = xmlnode.Attributes.GetNamedItem("guid").InnerText

            ' Registering the current GUID here is what makes GetCXEntitySG recognise this class's
            ' schema on elements.
            GuidList.Add(guidstr.ToLower)
            If guidstr Is Nothing OrElse guidstr = "" Then Continue For

            Dim eleList As New List(Of Element)
            Dim eletypeList As New List(Of Element)

            Dim className As String = xmlnode.Attributes.GetNamedItem("ShortClass").InnerText
            If Not m_GJGuidColl.Contains(className) Then
                m_GJGuidColl.Add(New Guid(guidstr), className)
            End If
            '设置实体数值
            '(1)如果没有这个实例的更新GUID数据则根据原来的新建
            '(2)如果有实例的参数可删除这个实例的参数GUID然后自己生成较新的GUID
            GetRevitElementClass.GetUpdateElementType(doc, guidstr, className, eletypeList, eleList)
            ' Data is searched in order: first the current guid, then the derived GUID, then the
            ' old ClassGuid. Data is copied only when nothing yet carries the current guid, and
            ' the first of the two older GUIDs that finds elements is the source.
            If eleList.Count = 0 AndAlso eletypeList.Count = 0 Then
                GetRevitElementClass.GetUpdateElementType(doc, guidValue, className, eletypeList, eleList)
                If eletypeList.Count > 0 OrElse eleList.Count > 0 Then
                    Dim pCol As New ProperDataClass
                    eletypeList.AddRange(eleList)
                    pCol.eleList = eletypeList
                    pCol.guid = guidValue
                    ' Every "AXS" and "PTT" substring is removed from the class name used as the
                    ' cache key of the copy entity. For example, "AXSW" becomes "W".
                    pCol.ClassName = className.Replace("AXS", "").Replace("PTT", "")
                    pCol.pCol = newPropertyCollection

                    ' Keyed by the current guid, which becomes the target schema. Two ClassInfo
                    ' nodes with the same guid would throw here.
                    m_CollectInEntity.Add(guidstr, pCol)
                Else
                    GetRevitElementClass.GetUpdateElementType(doc, OldGuid, className, eletypeList, eleList)

                    If eletypeList.Count > 0 OrElse eleList.Count > 0 Then
                        Dim pCol As New ProperDataClass
                        eletypeList.AddRange(eleList)
                        pCol.eleList = eletypeList
                        pCol.guid = OldGuid
                        pCol.ClassName = className.Replace("AXS", "").Replace("PTT", "")
                        pCol.pCol = newPropertyCollection

                        m_CollectInEntity.Add(guidstr, pCol)
                    End If
                End If

            End If

            ' The first definition read for a class name is kept, including one from an earlier
            ' load.
            If Not m_GJPropertyColl.ContainsKey(className) Then
                m_GJPropertyColl.Add(className, newPropertyCollection)
            End If

            ' Registers the current-GUID map schema for this class even when no elements need
            ' copying.
            NewGetEntity(className, doc, newPropertyCollection, guidstr)

        Next
        Try

            NewTrans.Start()

            If m_CollectInEntity.Count > 0 Then
                Dim m_index As Integer = 0
                For Each entry As KeyValuePair(Of String, ProperDataClass) In m_CollectInEntity

                    Dim pCollect As ProperDataClass = entry.Value
                    ' Rebuilds the target entity under the current GUID with the class's
                    ' definition.
                    Dim newEntity1 As Entity = NewGetEntity(pCollect.ClassName, doc, pCollect.pCol, entry.Key)

                    For i2 As Integer = 0 To pCollect.eleList.Count - 1
                        Dim ele As Element = pCollect.eleList(i2)
                        ' Reads the values from the source GUID. Elements that hold nothing there
                        ' are not given the new entity.
                        Dim doPropertList As List(Of PropertyData) = GetProperties(ele, pCollect.guid)
                        If doPropertList.Count = 0 Then
                            Continue For
                        End If
                        ' AddProperty attaches the target entity only if the element lacks this
                        ' schema. Each value is then written explicitly under the target GUID, so
                        ' the values land in its "ZGProperties" map.
                        AddProperty(ele, newEntity1)
                        For Each prop As PropertyData In doPropertList
                            SetPropertyValue(ele, prop.propertyName, prop.propertyValue, New Guid(entry.Key), doc)
                        Next
                    Next
                    m_index += 1

                Next
            End If


            ' GuidNewlist holds the old and derived GUID of every class. The existing check erases
            ' only those that served as a copy source above.
            For i As Integer = 0 To GuidNewlist.Count - 1
                Dim oldSchema As Schema = Schema.Lookup(New Guid(GuidNewlist(i)))
                ' Only a schema whose data was copied above is erased. Another keeps its entities.
                If oldSchema Is Nothing OrElse Not m_CollectInEntity.Values.Any(Function(p) p.guid = GuidNewlist(i)) Then Continue For
                Try
                    RevitVersionClass.EraseSchemaAndAllEntities(doc, oldSchema)
                Catch ex As Exception

                End Try

            Next

            NewTrans.Commit()
        Catch ex As Exception
            ' Any failure in the copy or erase step shows the message with its stack trace and
            ' rolls back all of it.
            MsgBox(ex.Message + " 错误需提交至开发人员！" + ex.StackTrace, , "信息")
            NewTrans.RollBack()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the element's properties from its recognised schema. If the element's ZGCODE differs
    ''' from its type's ZGCODE, it first replaces the element's entity with the cached entity for
    ''' the type's code. Elements without a type (id -1) get an empty list. Changes made here need a
    ''' transaction already open by the caller.
    ''' </summary>
    Public Shared Function GetListPropeyData(element As Element, doc As Document) As List(Of PropertyData)
        Dim lx As New List(Of PropertyData)
        Dim bTypeID As ElementId
        bTypeID = element.GetTypeId
        If bTypeID.IntegerValue = -1 Then
            Return lx
        End If
        ' The transaction created here is never started.
        Dim m_Trans As New Transaction(doc, "LX")
        lx = GetProperties(element)
        If lx IsNot Nothing Then
            Dim bxName As String
            bxName = GetPropertyValue(element, "ZGCODE", doc)
            Dim bxTypeName As String
            Dim typeElem As Element = doc.GetElement(bTypeID)

            bxTypeName = GetPropertyValue(typeElem, "ZGCODE", doc)
            ' A mismatch means the element carries a different class than its type. It is re-based
            ' on the type's class, and its values start from that class's defaults.
            If bxName <> bxTypeName Then

                Try
                    Try

                        ' GetEntity is called without a definition or GUID, so it only works when
                        ' an entity for that code is already cached. Any failure is swallowed and
                        ' the earlier list is returned.
                        Dim typeEntity As Entity = GetEntity(bxTypeName, doc)
                        ClearProperty(element)

                        AddProperty(element, typeEntity)
                        lx = GetProperties(element)

                    Catch ex As Exception
                    End Try
                Finally

                End Try
            End If
        End If


        ' GetProperties returns an empty list rather than Nothing, so this branch runs only if lx
        ' became Nothing some other way.
        If lx Is Nothing Then
            Dim typeElem As Element = doc.GetElement(bTypeID)
            Dim bxTypeName As String = GetPropertyValue(typeElem, "ZGCODE", doc)
            Try
                Try
                    AddProperty(element, GetEntity(bxTypeName, doc))
                    lx = GetProperties(element)
                Catch ex As Exception
                End Try
            Finally

            End Try

        End If

        Return lx
    End Function


    '5D
    Public Shared Sub InitProPerties_5D(doc As Document)
        ' Loads the class list from Data\GuidPara.xml under SysPath and builds per-field schemas
        ' under each class's project-derived GUID. It collects values still stored under old or
        ' derived GUIDs, resets one parameter on every element shown in a 3D view, regenerates,
        ' and saves when old-GUID data was found.
        Dim doc1 As New XmlDocument
        Dim nodel1 As XmlNode = Nothing
        Dim nodeElement As XmlElement = Nothing
        ' The file is read from a fixed location relative to SysPath.
        Dim path As String = SysPath + "\Data\GuidPara.xml"

        doc1.Load(path)

        If doc1 Is Nothing Then Exit Sub
        Dim root As XmlElement = doc1.DocumentElement

        Dim nodeList As XmlNodeList = root.GetElementsByTagName("ClassInfo")

        If nodeList Is Nothing Then Exit Sub


        Dim bUpdate As Boolean = False
        Dim newPropertyCollection As New Collection

        Dim m_trans As New Transaction(doc, "LX")

        Dim eleList As IList(Of Element) = Nothing
        Dim eletypeList As IList(Of Element) = Nothing

        Dim NewGuid As String = ""
        Dim index As Integer = 0
        Dim OldGNewlGuiDic As New Dictionary(Of String, String)

        Dim m_geoList As New Dictionary(Of String, Dictionary(Of ElementId, List(Of PropertyData)))
        Dim m_geoList1 As New Dictionary(Of String, Dictionary(Of Element, List(Of PropertyData)))
        Dim m_StrList As New Collection

        For i As Integer = 0 To nodeList.Count - 1
            Dim xmlnode As XmlNode = nodeList.Item(i)
            newPropertyCollection = CollectionAdd(xmlnode)

            Dim className As String = xmlnode.Attributes.GetNamedItem("ShortClass").InnerText
            Dim classGuid As String = xmlnode.Attributes.GetNamedItem("ClassGuid").InnerText
            eleList = Nothing
            eletypeList = Nothing
            ' Finds instances and types that still carry data under the old ClassGuid.
            GetRevitElementClass.GetUpdateElementType(doc, classGuid, className, eletypeList, eleList)


            ' m_StrList maps both the old and the derived GUID to the same one-entry dictionary
            ' from class name to definition. This is the shape UpdataProject expects in listCol.
            Dim dic As New Dictionary(Of String, Collection)
            dic.Add(className, newPropertyCollection)
            m_StrList.Add(dic, classGuid)

            '设置实体数值
            '(1)如果没有这个实例的更新GUID数据则根据原来的新建
            '(2)如果有实例的参数可删除这个实例的参数GUID然后自己生成较新的GUID
            Dim bOldFound As Boolean = False
            ' Finding old-GUID elements for any class makes bUpdate True, and that leads to
            ' doc.Save at the end.
            If (eleList IsNot Nothing AndAlso eleList.Count > 0) OrElse (eletypeList IsNot Nothing AndAlso eletypeList.Count > 0) Then
                bUpdate = True
                bOldFound = True
            End If

            ' For example, with the project's UniqueId the ClassGuid
            ' "aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee" turns into the project prefix plus
            ' "dddd-eeeeeeeeeeee", as traced in GetNewGuid.
            NewGuid = GetNewGuid(doc, classGuid)
            m_StrList.Add(dic, NewGuid)

            OldGNewlGuiDic.Add(classGuid, NewGuid)
            ' From here on classGuid holds the derived GUID. The schema is built and looked up
            ' under that GUID.
            classGuid = NewGuid
            If Not m_GJGuidColl.Contains(className) Then
                m_GJGuidColl.Add(New Guid(classGuid), className)
            End If
            If Not m_GJPropertyColl.ContainsKey(className) Then
                m_GJPropertyColl.Add(className, newPropertyCollection)
            End If


            ' Caches the per-field entity under the class name in m_Init5DEntity.
            Call GetEntity5D(className, doc, newPropertyCollection, classGuid)

            ' Data still on the old ClassGuid is read by element. Because bOldFound is set, elements
            ' found this way skip the check of the derived schema.
            UpdatOldEntityGuid(eleList, eletypeList, xmlnode.Attributes.GetNamedItem("ClassGuid").InnerText, m_geoList1, newPropertyCollection)
            If bOldFound Then
                Continue For
            End If
            ' Reached only when no element still had old-GUID data for this class. Elements
            ' already on the derived GUID are then gathered into m_geoList.
            eleList = Nothing
            eletypeList = Nothing
            GetRevitElementClass.GetUpdateElementType(doc, classGuid, className, eletypeList, eleList)
            UpdateProperty(eleList, eletypeList, doc, className, NewGuid, newPropertyCollection, m_geoList)
        Next

        Dim Traans As New Transaction(doc, "LX")
        ' The view pass runs only when some class had data under an old or derived GUID.
        If m_geoList.Count > 0 OrElse m_geoList1.Count > 0 Then
            ' The pass covers only elements visible in this 3D view, not every element of the
            ' document.
            Dim m_view As View3D = RevitClass.Create3DView(doc, "指标")
            Dim m_number As Integer = 0
            Try
                Traans.Start()
                If m_view IsNot Nothing Then

                    Dim viewElems As IList(Of Element) = New FilteredElementCollector(doc, m_view.Id).ToElements

                    For i As Integer = 0 To viewElems.Count - 1
                        m_number = i
                        Dim elem = viewElems(i)
                        ' For each element that has the parameter with this integer id and can
                        ' write it, the value is set to 0 and then given the display string.
                        ' Read-only ones are skipped.
                        If elem.Parameter(-1001552) IsNot Nothing Then

                            If elem.Parameter(-1001552).IsReadOnly Then
                                Continue For
                            End If
                            elem.Parameter(-1001552).Set(0)
                            elem.Parameter(-1001552).SetValueString("分析")
                        End If
                    Next
                End If
            Catch ex As Exception
                MsgBox(ex.Message.ToString)
            Finally
                ' The commit sits in Finally, so the edits made before any error are kept.
                Traans.Commit()
            End Try
        End If
        Traans = New Transaction(doc, "LX")
        Try
            Traans.Start()
            ' Regeneration runs in its own transaction, after the parameter edits are committed.
            doc.Regenerate()
        Finally
            Traans.Commit()
        End Try


        ' Shows the dialog at most once per call and hands the pending state to
        ' m_bUpdateProperty_5D before clearing the flag.
        If m_bUpdateProperty Then
            m_bUpdateProperty_5D = True
            Autodesk.Revit.UI.TaskDialog.Show("提示", "项目涉及实体属性变更，建议进行属性更新同时换组类型")
            m_bUpdateProperty = False
        End If

        If bUpdate = True Then
            doc.Save()
        End If


    End Sub
    ''' <summary>
    ''' Makes sure an element type named "定制" exists and carries the cached 5D entity of that name.
    ''' The type is found by name or made by duplicating the first text note type. The document is
    ''' saved afterwards whenever it has a path, including after a rollback.
    ''' </summary>
    Public Shared Sub Add5DProjectProperty(doc As Document)

        Dim m_Trans As New Transaction(doc, "LX")
        m_Trans.Start()
        Dim m_ele As Element
        Try
            m_ele = Nothing


            Dim m_textnoteType As List(Of Element) = New FilteredElementCollector(doc).OfClass(GetType(TextNoteType)).ToElements.ToList

            ' Lookup order: the helper's search by name, then text note types with that exact
            ' name, and finally a duplicate of the first text note type.
            Dim tempsList As IList(Of Element) = GetRevitElementClass.GetElementType(doc, "定制")

            If tempsList.Count = 0 Then

                For Each it As Element In m_textnoteType
                    If it.Name = "定制" Then
                        tempsList.Add(it)
                        Exit For
                    End If
                Next
            End If

            ' With no text note types in the document the index access throws. The catch then
            ' rolls back everything done here.
            If tempsList.Count = 0 Then

                Dim m_text As TextNoteType = CType(m_textnoteType(0), TextNoteType)
                Dim m_duplateType As TextNoteType = Nothing
                '复制文字类型
                m_duplateType = TryCast(m_text.Duplicate("定制"), TextNoteType)

                m_ele = m_duplateType


            Else
                m_ele = tempsList.ToList()(0)
            End If

            Dim m_proList As New List(Of PropertyData)
            m_proList = GetProperties(m_ele)
            ' Attaches the entity only when the element has no recognised properties yet.
            ' m_Init5DEntity must already hold the "定制" entry, which InitProPerties_5D adds when
            ' the XML has that class.
            If m_proList Is Nothing Or m_proList.Count = 0 Then
                AddProperty(m_ele, CType(m_Init5DEntity.Item("定制"), Entity))
            End If
            m_Trans.Commit()
        Catch ex As Exception
            m_Trans.RollBack()
        End Try
        ' A document with no path has never been saved, so it is left unsaved.
        If doc.PathName IsNot Nothing AndAlso doc.PathName <> "" Then
            doc.Save()
        End If
    End Sub

    ''' <summary>
    ''' Writes collected property values onto current-GUID entities in two passes. First, elements
    ''' with data under old GUIDs (dic1) get an entity under the derived GUID, skipping ids in
    ''' listEleId. Second, for data already under derived GUIDs (dic), the schema is erased
    ''' everywhere and rebuilt, and the saved values are written back. Both passes copy some "PT"
    ''' values under extra names that the element lacks.
    ''' </summary>
    Private Shared Sub UpdataProject(dic As Dictionary(Of String, Dictionary(Of ElementId, List(Of PropertyData))), dic1 As Dictionary(Of String, Dictionary(Of Element, List(Of PropertyData))), doc As Document, listCol As Collection, listEleId As HashSet(Of ElementId))
        For Each s As KeyValuePair(Of String, Dictionary(Of Element, List(Of PropertyData))) In dic1
            Dim m_dic As Dictionary(Of Element, List(Of PropertyData)) = s.Value
            Dim guidValue As String = s.Key
            ' listCol is keyed by GUID string and holds a one-entry dictionary from class name to
            ' definition. GUIDs without an entry are skipped in this pass only.
            If Not listCol.Contains(guidValue) Then Continue For

            Dim pCol1 As Dictionary(Of String, Collection) = CType(listCol.Item(guidValue), Dictionary(Of String, Collection))

            Dim ClassName As String = ""
            Dim MyPcol1 As New Collection

            ' With one entry this simply takes it. If there were more, the last one would win.
            For Each key1 As KeyValuePair(Of String, Collection) In pCol1
                ClassName = key1.Key
                MyPcol1 = key1.Value
            Next
            '创建新的实体
            Dim myGuid As String = GetNewGuid(doc, guidValue)

            ' GetEntity returns the cached entity when the class name is already in EntityCol. In
            ' that case the derived GUID computed above is not used.
            Dim newEntity1 As Entity = GetEntity(ClassName, doc, MyPcol1, myGuid)
            If newEntity1 Is Nothing Then
                Continue For
            End If

            Dim doPropertList As List(Of PropertyData)


            For Each s1 As KeyValuePair(Of Element, List(Of PropertyData)) In m_dic
                Dim doItem As Element = s1.Key
                ' Elements also found under the derived GUID are handled by the second pass, so
                ' they are skipped here.
                If listEleId.Contains(doItem.Id) Then Continue For
                doPropertList = s1.Value


                AddProperty(doItem, newEntity1)
                ' Names the element already stores. A name derived below is only written when it
                ' is not among these.
                Dim dic2 As New HashSet(Of String)
                For Each prop As PropertyData In doPropertList
                    If Not dic2.Contains(prop.propertyName) Then
                        dic2.Add(prop.propertyName)
                    End If
                Next


                For Each prop As PropertyData In doPropertList
                    SetPropertyValue(doItem, prop.propertyName, prop.propertyValue, doc)
                    ' For class "PT", a name containing "1000%" is also written with that part
                    ' changed to "1000&" and to "150". For example, "A1000%B" also fills "A1000&B"
                    ' and "A150B".
                    If ClassName = "PT" Then
                        If prop.propertyName.Contains("1000%") Then
                            Dim m_str As String = prop.propertyName.Replace("1000%", "1000&")
                            If Not dic2.Contains(m_str) Then
                                SetPropertyValue(doItem, m_str, prop.propertyValue, doc)
                            End If

                            m_str = prop.propertyName.Replace("1000%", "150")
                            If Not dic2.Contains(m_str) Then
                                SetPropertyValue(doItem, m_str, prop.propertyValue, doc)
                            End If

                        End If
                    End If
                    ' For class "PT", "INh" and "ONh" are also copied to the names with "Nh"
                    ' replaced by "H", giving "IH" and "OH".
                    If ClassName = "PT" Then
                        If prop.propertyName = "INh" OrElse prop.propertyName = "ONh" Then
                            Dim m_str As String = prop.propertyName.Replace("Nh", "H")
                            If Not dic2.Contains(m_str) Then
                                SetPropertyValue(doItem, m_str, prop.propertyValue, doc)
                            End If

                        End If
                    End If


                Next

            Next

        Next

        For Each s As KeyValuePair(Of String, Dictionary(Of ElementId, List(Of PropertyData))) In dic
            Dim m_dic As Dictionary(Of ElementId, List(Of PropertyData)) = s.Value
            Dim guidValue As String = s.Key

            ' Erasing the schema removes its entity from every element. The values survive only in
            ' the snapshot held in dic, so that snapshot must be taken before this call.
            Dim listSchema As IList(Of Schema) = Schema.ListSchemas()
            If listSchema IsNot Nothing Then
                For Each sch As Schema In listSchema
                    If sch.GUID.ToString.ToUpper = guidValue.ToUpper Then RevitVersionClass.EraseSchemaAndAllEntities(doc, sch)
                Next
            End If


            Dim ClassName As String = ""
            Dim MyPcol1 As New Collection
            ' In this pass the GUID has to be in listCol; there is no check like the one in the
            ' first pass.
            Dim pCol1 As Dictionary(Of String, Collection) = CType(listCol.Item(guidValue), Dictionary(Of String, Collection))


            For Each key1 As KeyValuePair(Of String, Collection) In pCol1
                ClassName = key1.Key
                MyPcol1 = key1.Value
            Next
            '创建新的实体
            Dim newEntity1 As Entity = GetEntity(ClassName, doc, MyPcol1, guidValue)
            If newEntity1 Is Nothing Then
                Continue For
            End If

            ' Values are written back through SetPropertyValue, which resolves the schema from
            ' GuidList, not from guidValue.
            Dim doPropertList As List(Of PropertyData)
            For Each s1 As KeyValuePair(Of ElementId, List(Of PropertyData)) In m_dic
                Dim doItem As Element = doc.GetElement(s1.Key)
                doPropertList = s1.Value

                AddProperty(doItem, newEntity1)
                Dim dic2 As New HashSet(Of String)
                For Each prop As PropertyData In doPropertList
                    If Not dic2.Contains(prop.propertyName) Then
                        dic2.Add(prop.propertyName)
                    End If
                Next


                For Each prop As PropertyData In doPropertList
                    SetPropertyValue(doItem, prop.propertyName, prop.propertyValue, doc)
                    If ClassName = "PT" Then
                        If prop.propertyName.Contains("1000%") Then
                            Dim m_str As String = prop.propertyName.Replace("1000%", "1000&")
                            If Not dic2.Contains(m_str) Then
                                SetPropertyValue(doItem, m_str, prop.propertyValue, doc)

                            End If

                            m_str = prop.propertyName.Replace("1000%", "150")
                            ' Here the "150" name also drops "WinL1". For example, "WinL11000%"
                            ' gives "WinL11000&" and "150".
                            m_str = m_str.Replace("WinL1", "")
                            If Not dic2.Contains(m_str) Then
                                SetPropertyValue(doItem, m_str, prop.propertyValue, doc)
                            End If
                        End If
                    End If
                    If ClassName = "PT" Then
                        If prop.propertyName = "INh" OrElse prop.propertyName = "ONh" Then
                            Dim m_str As String = prop.propertyName.Replace("Nh", "H")
                            If Not dic2.Contains(m_str) Then
                                SetPropertyValue(doItem, m_str, prop.propertyValue, doc)
                            End If

                        End If
                    End If

                Next

            Next

        Next
    End Sub
    ''' <summary>
    ''' Turns the child elements of one ClassInfo node into PropertyData entries keyed by their
    ''' "guid" attribute, which serves as the property name. Attributes that are absent or empty
    ''' leave the PropertyData defaults in place.
    ''' </summary>
    Private Shared Function CollectionAdd(xmlnode As XmlNode) As Collection
        Dim m_collect As New Collection

        For i As Integer = 0 To xmlnode.ChildNodes.Count - 1

            Dim propDatanIfo As New PropertyData
            ' Every child node must be an element; a comment or text child cannot be converted to
            ' XmlElement.
            Dim xmlele As XmlElement = xmlnode.ChildNodes.Item(i)
            propDatanIfo.propertyName = xmlele.GetAttribute("guid")
            propDatanIfo.oldPropertyName = xmlele.GetAttribute("oldguid")

            propDatanIfo.propertyValue = xmlele.GetAttribute("DefaultValue")

            Dim valueTypeStr As String = xmlele.GetAttribute("valueType")

            If valueTypeStr <> "" Then propDatanIfo.valueType = CInt(valueTypeStr)

            Dim valueListStr As String = xmlele.GetAttribute("valueList")
            ' The value list is split on ";". For example, "A;B;C" gives three entries.
            If valueListStr <> "" Then propDatanIfo.valueList = valueListStr.Split(New Char() {";"c})
            Dim bExtendStr As String = xmlele.GetAttribute("bExtend")
            If bExtendStr <> "" Then propDatanIfo.bExtend = CInt(bExtendStr)

            Dim bBelongStr As String = xmlele.GetAttribute("bBelong")
            If bBelongStr <> "" Then propDatanIfo.bBelong = CInt(bBelongStr)

            Dim formulaStr As String = xmlele.GetAttribute("formula")
            If formulaStr <> "" Then

            End If

            Dim constraintStr As String = xmlele.GetAttribute("constraint")
            If constraintStr <> "" Then

            End If

            ' A repeated property name keeps its first definition.
            If Not m_collect.Contains(propDatanIfo.propertyName) Then
                m_collect.Add(propDatanIfo, propDatanIfo.propertyName)
            End If


        Next

        Return m_collect
    End Function

#End Region
    ''' <summary>
    ''' Holds a GUID string with separate type and instance lists.
    ''' </summary>
    Public Class EntityObjClass
        Public guid As String = ""
        Public eleTypeList As New List(Of Element)
        Public eleList As New List(Of Element)
    End Class
    ''' <summary>
    ''' One pending copy in NewInitProPerties. guid is the GUID the data is read from, eleList holds
    ''' types followed by instances, pCol is the class definition, and ClassName is the name the
    ''' target entity is cached under.
    ''' </summary>
    Public Class ProperDataClass
        Public guid As String = ""
        Public eleList As New List(Of Element)

        Public pCol As New Collection
        Public ClassName As String = ""
    End Class

    ''' <summary>
    ''' Attaches the entity only if the element has no entity of the same schema yet. An existing
    ''' entity is left as it is, and its values are not overwritten. Returns True only when
    ''' SetEntity was called.
    ''' </summary>
    Public Shared Function AddProperty(element As Element, entity As Entity) As Boolean
        Dim result As Boolean = False
        If element Is Nothing Then Return result
        If entity Is Nothing OrElse entity.Schema Is Nothing Then
            Return result
        End If

        If element.GetEntitySchemaGuids().Count = 0 Then
            element.SetEntity(entity)
            result = True
        Else


            Dim equalIt As Boolean = False
            ' Compares each schema GUID on the element with the entity's schema GUID.
            For Each schemaId As Guid In element.GetEntitySchemaGuids()
                If schemaId.Equals(entity.SchemaGUID) Then
                    equalIt = True
                End If
            Next

            If Not equalIt Then
                element.SetEntity(entity)
                result = True
            End If
        End If
        Return result


    End Function

    ''' <summary>
    ''' Returns the element's entity for its recognised schema, or Nothing when the element has no
    ''' schemas or none of them is in GuidList.
    ''' </summary>
    Public Shared Function GetPropertyEntity(element As Element) As Entity

        If element.GetEntitySchemaGuids().Count = 0 Then
            Return Nothing
        End If
        Dim myGuid As Guid = GetCXEntitySG(element.GetEntitySchemaGuids())
        If myGuid.Equals(m_DfGuid) Then
            Return Nothing
        End If
        Dim mySchema As Schema = Schema.Lookup(myGuid)

        Return element.GetEntity(mySchema)
    End Function

    ''' <summary>
    ''' Deletes only the entity of the recognised schema. Entities of other schemas stay on the
    ''' element.
    ''' </summary>
    Public Shared Sub ClearProperty(element As Element)
        If element.GetEntitySchemaGuids().Count = 0 Then
            Return
        End If

        Dim myGuid As Guid = GetCXEntitySG(element.GetEntitySchemaGuids())
        If myGuid.Equals(m_DfGuid) Then
            Return
        End If

        Dim mySchema As Schema = Schema.Lookup(myGuid)
        element.DeleteEntity(mySchema)
    End Sub

    ''' <summary>
    ''' Deletes the entity of the schema with the given GUID, if that schema is loaded. A malformed
    ''' guidstr throws in the Guid constructor.
    ''' </summary>
    Public Shared Sub NewClearProperty(element As Element, guidstr As String)
        If element.GetEntitySchemaGuids().Count = 0 Then
            Return
        End If

        Dim myGuid As Guid = New Guid(guidstr)


        Dim mySchema As Schema = Schema.Lookup(myGuid)
        If mySchema Is Nothing Then Exit Sub
        element.DeleteEntity(mySchema)
    End Sub
    ''' <summary>
    ''' Returns the first of the element's schema GUIDs whose lower-case text is in GuidList.
    ''' Guid.ToString yields lower case, which matches how NewInitProPerties stores entries. When
    ''' several match, the order of the list decides.
    ''' </summary>
    Public Shared Function GetCXEntitySG(guids As List(Of Guid)) As Guid
        For Each myguid As Guid In guids
            If GuidList.Contains(myguid.ToString.ToLower) Then
                Return myguid
            End If
        Next
        Return m_DfGuid

    End Function

    ''' <summary>
    ''' Returns a value in this order: the schema field with this name, then the "ZGProperties" map
    ''' entry, then the DefaultValue from the m_GJPropertyColl definition keyed by the map's
    ''' "ClassGuid" entry. Otherwise it returns "". Elements without a recognised schema also give
    ''' "".
    ''' </summary>
    Public Shared Function GetPropertyValue(element As Element, name As String, m_doc As Document) As String
        Dim result As String = ""
        If element Is Nothing Then Return ""
        If element.GetEntitySchemaGuids().Count > 0 Then


            Dim myGuid As Guid = GetCXEntitySG(element.GetEntitySchemaGuids())
            If myGuid.Equals(m_DfGuid) Then
                Return ""
            End If
            Dim mySchema As Schema = Schema.Lookup(myGuid)
            If mySchema Is Nothing Then Return ""
            Dim myEntity As Entity = element.GetEntity(mySchema)
            If myEntity Is Nothing OrElse myEntity.Schema Is Nothing Then
                Return ""
            End If
            ' Per-field schemas built by NewSchemaBuilder have fields named after properties. Map
            ' schemas have none, so their values are found in the map.
            Dim myField As Field = mySchema.GetField(name)
            If myField Is Nothing Then

                myField = mySchema.GetField("ZGProperties")
                If myField Is Nothing Then Return ""
                Dim dic As IDictionary(Of String, String) = myEntity.Get(Of IDictionary(Of String, String))(myField)
                If dic.ContainsKey(name) Then Return dic(name)
                Dim m_GuidStr As String = ""
                If dic.ContainsKey("ClassGuid") Then m_GuidStr = dic("ClassGuid")

                ' The fallback only applies when an m_GJPropertyColl key equals the stored
                ' ClassGuid value.
                If m_GJPropertyColl.ContainsKey(m_GuidStr) Then
                    Dim pCol As Collection = m_GJPropertyColl(m_GuidStr)
                    If pCol.Contains(name) Then
                        Dim pData As PropertyData = pCol(name)
                        Return pData.propertyValue
                    End If
                End If

                Return ""
            End If

            result = myEntity.Get(Of String)(myField)

        End If

        Return result

    End Function
    ''' <summary>
    ''' Returns the recognised schema's "ZGProperties" map. An empty new dictionary is returned when
    ''' there is no recognised schema, no entity or no such field.
    ''' </summary>
    Public Shared Function GetPropertyDic(element As Element, m_doc As Document) As IDictionary(Of String, String)
        Dim result As String = ""
        If element Is Nothing Then Return New Dictionary(Of String, String)
        If element.GetEntitySchemaGuids().Count > 0 Then


            Dim myGuid As Guid = GetCXEntitySG(element.GetEntitySchemaGuids())
            If myGuid.Equals(m_DfGuid) Then
                Return New Dictionary(Of String, String)
            End If
            Dim mySchema As Schema = Schema.Lookup(myGuid)
            If mySchema Is Nothing Then Return New Dictionary(Of String, String)
            Dim myEntity As Entity = element.GetEntity(mySchema)
            If myEntity Is Nothing OrElse myEntity.Schema Is Nothing Then
                Return New Dictionary(Of String, String)
            End If


            Dim myField As Field = mySchema.GetField("ZGProperties")
            If myField IsNot Nothing Then
                Return myEntity.Get(Of IDictionary(Of String, String))(myField)

            End If



        End If

        Return New Dictionary(Of String, String)

    End Function

    ''' <summary>
    ''' Adds one entry per numbered level that has a level above it. The key holds the number and
    ''' the elevation range in metres, and the value is the lower level. For example, number "2" at
    ''' 3.0 with the next level at 6.0 gives the key "2:", a tab, then "3.0~~~6.0m".
    ''' </summary>
    Public Shared Sub loadFloorInformation(doc As Document, ByRef rfDic As Dictionary(Of String, FloorDefinition))

        Dim existinglevels As New List(Of FloorDefinition)
        existinglevels = GetRevitFloor(doc)
        ' Stops at the second-last level because each entry needs the next level's elevation. The
        ' list comes from GetNewRevitFloor sorted by elevation, unless RevitClass.RevitFloorList
        ' was already filled.
        For i As Integer = 0 To existinglevels.Count - 2

            Dim level1 As FloorDefinition = existinglevels(i)
            If level1.Number Is Nothing Or level1.Number = "" Then
                Continue For
            End If
            Dim level2 As FloorDefinition = existinglevels(i + 1)
            ' Format with "f1" keeps one decimal, so 3.048 shows as "3.0".
            Dim floorNo As String = level1.Number + ":	" + Format(level1.mElevation, "f1") + "~~~" + Format(level2.mElevation, "f1") + "m"


            If Not rfDic.ContainsKey(floorNo) Then
                rfDic.Add(floorNo, level1)
            End If

        Next


    End Sub

    ''' <summary>
    ''' Writes through the element's recognised schema. Elements with no schema at all are skipped,
    ''' and Nothing is stored as "". Needs a transaction already open by the caller.
    ''' </summary>
    Public Shared Sub SetPropertyValue(element As Element, name As String, value As String, m_doc As Document)
        If element Is Nothing Then Return
        If value Is Nothing Then value = ""

        If element Is Nothing OrElse element.GetEntitySchemaGuids().Count = 0 Then
            Return
        End If


        Dim myGuid As Guid = GetCXEntitySG(element.GetEntitySchemaGuids().ToList())
        SetEntityValue(element, myGuid, name, value, m_doc)

    End Sub
    ''' <summary>
    ''' Writes through the given schema GUID instead of the recognised one. NewInitProPerties uses
    ''' this to fill a new entity before GuidList lookups would find it.
    ''' </summary>
    Public Shared Sub SetPropertyValue(element As Element, name As String, value As String, guid As Guid, m_doc As Document)
        If element Is Nothing Then Return
        If value Is Nothing Then value = ""

        If element Is Nothing OrElse element.GetEntitySchemaGuids().Count = 0 Then
            Return
        End If

        SetEntityValue(element, guid, name, value, m_doc)


    End Sub
    ''' <summary>
    ''' Writes one value to the entity of the schema myGuid, on the element or, for type-level
    ''' properties, on its type. A named field is set directly; otherwise the value goes into the
    ''' "ZGProperties" map.
    ''' </summary>
    Private Shared Sub SetEntityValue(element As Element, myGuid As Guid, name As String, value As String, m_doc As Document)
        If myGuid.Equals(m_DfGuid) Then
            Return
        End If

        Dim mySchema As Schema = Schema.Lookup(myGuid)
        Dim myEntity As Entity = element.GetEntity(mySchema)
        If myEntity Is Nothing OrElse myEntity.Schema Is Nothing Then
            Return
        End If
        Dim GuidStr As String = ""
        Dim bOnType = False
        ' Only schemas with a simple "ClassGuid" field can redirect a write. The definition is
        ' looked up in m_GJPropertyColl by that field's value.
        Dim mySchemaField As Field = mySchema.GetField("ClassGuid")

        If mySchemaField IsNot Nothing Then

            GuidStr = myEntity.Get(Of String)(mySchemaField)
            If m_GJPropertyColl.ContainsKey(GuidStr) Then
                Dim pCol As Collection = m_GJPropertyColl(GuidStr)
                If pCol.Contains(name) Then
                    Dim GJ_Pro As PropertyData = pCol.Item(name)
                    If GJ_Pro.bBelong = 1 Then
                        bOnType = True
                    End If
                End If
            End If
        End If

        ' bBelong = 1 marks a property stored on the type. For groups with this particular
        ' ClassGuid, the target is the type of a TextNote member; with several, the last one found
        ' wins.
        If bOnType Then
            If element.GetTypeId IsNot Nothing AndAlso element.GetTypeId.IntegerValue <> -1 Then
                If GuidStr = "0c7fef5e-8d92-4276-92e3-a21741d69e4c" AndAlso TypeOf element Is Group Then
                    Dim memberIds As IList(Of ElementId) = (CType(element, Group).GetMemberIds)
                    For Each memberId As ElementId In memberIds
                        If TypeOf m_doc.GetElement(memberId) Is TextNote Then
                            element = m_doc.GetElement(m_doc.GetElement(memberId).GetTypeId)
                        End If
                    Next
                Else
                    element = m_doc.GetElement(element.GetTypeId)
                End If
                myEntity = element.GetEntity(mySchema)

                If myEntity Is Nothing OrElse myEntity.Schema Is Nothing Then

                    Return
                End If


            End If


        End If
        Dim myField As Field = mySchema.GetField(name)

        ' The map is read, changed and written back whole, followed by SetEntity, because the
        ' entity handed out is not stored until SetEntity is called. An existing key is removed
        ' first so Add does not throw.
        If myField Is Nothing Then
            myField = mySchema.GetField("ZGProperties")
            If myField IsNot Nothing Then
                Dim dic As IDictionary(Of String, String) = myEntity.Get(Of IDictionary(Of String, String))(myField)
                If dic.ContainsKey(name) Then dic.Remove(name)
                dic.Add(name, value)
                myEntity.Set(Of IDictionary(Of String, String))(myField, dic)
                element.SetEntity(myEntity)
            End If

            Return
        End If
        myEntity.Set(Of String)(myField, value)
        element.SetEntity(myEntity)


    End Sub

    ''' <summary>
    ''' Starts and commits its own transaction, so it must be called with no transaction open. It
    ''' writes only to a named simple field of the recognised schema, without the map fallback or
    ''' the redirect to the type. Errors are swallowed, and the Finally still commits.
    ''' </summary>
    Public Shared Sub SetEntityValue(element As Element, name As String, value As String, m_doc As Document)
        Dim m_Trnas As New Transaction(m_doc, "ss")
        Try


            m_Trnas.Start()

            If element Is Nothing Then Return
            If value Is Nothing Then value = ""

            If element Is Nothing OrElse element.GetEntitySchemaGuids().Count = 0 Then
                Return
            End If


            Dim myGuid As Guid = GetCXEntitySG(element.GetEntitySchemaGuids().ToList())
            If myGuid.Equals(m_DfGuid) Then
                Return
            End If

            Dim mySchema As Schema = Schema.Lookup(myGuid)
            Dim myEntity As Entity = element.GetEntity(mySchema)
            ' A name that is not a field, such as one kept only in a "ZGProperties" map, leaves
            ' the element unchanged.
            Dim mySchemaField As Field = mySchema.GetField(name)
            If mySchemaField Is Nothing Then
                Return
            End If
            myEntity.Set(Of String)(mySchemaField, value)
            element.SetEntity(myEntity)
        Catch ex As Exception

        Finally
            m_Trnas.Commit()
        End Try


    End Sub

    ''' <summary>
    ''' Reads a field that holds a list of strings. Returns an empty list when there is no
    ''' recognised schema, no entity or no field of that name.
    ''' </summary>
    Public Shared Function GetPropertyArrayValue(element As Element, name As String) As List(Of String)
        Dim result As New List(Of String)

        If element.GetEntitySchemaGuids().Count > 0 Then


            Dim myGuid As Guid = GetCXEntitySG(element.GetEntitySchemaGuids())
            If myGuid.Equals(m_DfGuid) Then
                Return result
            End If
            Dim mySchema As Schema = Schema.Lookup(myGuid)
            Dim myEntity As Entity = element.GetEntity(mySchema)
            If myEntity Is Nothing OrElse myEntity.Schema Is Nothing Then
                Return result
            End If
            Dim myField As Field = mySchema.GetField(name)
            If myField Is Nothing Then
                Return result
            End If
            result = myEntity.Get(Of IList(Of String))(myField).ToList()

        End If

        Return result
    End Function

    ''' <summary>
    ''' Replaces a list-of-strings field on the recognised schema's entity. A null list, a missing
    ''' entity or a missing field leaves the element unchanged.
    ''' </summary>
    Public Shared Sub SetPropertyArrayValue(element As Element, name As String, values As List(Of String))
        If values Is Nothing Then
            Return
        End If

        If element.GetEntitySchemaGuids().Count = 0 Then
            Return
        End If


        Dim myGuid As Guid = GetCXEntitySG(element.GetEntitySchemaGuids())
        If myGuid.Equals(m_DfGuid) Then
            Return
        End If

        Dim mySchema As Schema = Schema.Lookup(myGuid)
        Dim myEntity As Entity = element.GetEntity(mySchema)
        If myEntity Is Nothing OrElse myEntity.Schema Is Nothing Then
            Return

        End If

        Dim myField As Field = mySchema.GetField(name)
        If myField Is Nothing Then
            Return
        End If
        myEntity.Set(Of IList(Of String))(myField, values)
        element.SetEntity(myEntity)
    End Sub

    ''' <summary>
    ''' Properties of the recognised schema, as an empty list when there is none. The result is
    ''' never Nothing.
    ''' </summary>
    Public Shared Function GetProperties(element As Element) As List(Of PropertyData)
        Dim result As New List(Of PropertyData)
        If element.GetEntitySchemaGuids().Count = 0 Then
            Return result
        End If
        Dim myGuid As Guid = GetCXEntitySG(element.GetEntitySchemaGuids())
        If myGuid.Equals(m_DfGuid) Then
            Return result
        End If

        result = GetProperties(element, myGuid.ToString)
        Return result
    End Function


    ''' <summary>
    ''' Flattens the entity of one schema into name/value pairs. Each simple field gives one pair
    ''' with the field name, and each map entry gives one pair with its key. So a map-layout entity
    ''' lists its properties, not the field "ZGProperties". The copy routines use this to take a
    ''' snapshot before they attach or erase anything.
    ''' </summary>
    Public Shared Function GetProperties(element As Element, guidStr As String) As List(Of PropertyData)
        Dim result As New List(Of PropertyData)
        If element.GetEntitySchemaGuids().Count = 0 Then
            Return result
        End If
        Dim myGuid As Guid = New Guid(guidStr)

        Dim mySchema As Schema = Schema.Lookup(myGuid)
        If mySchema Is Nothing Then Return result
        Dim myEntity As Entity = element.GetEntity(mySchema)
        If myEntity Is Nothing OrElse myEntity.Schema Is Nothing Then

            Return result
        End If
        ' Field types other than simple and map, such as arrays, are left out of the result.
        For Each myField As Field In mySchema.ListFields()
            If myField.ContainerType = ContainerType.Simple Then
                Dim prop As New PropertyData
                prop.propertyName = myField.FieldName
                prop.propertyValue = myEntity.Get(Of String)(myField)
                result.Add(prop)
            ElseIf myField.ContainerType = ContainerType.Map Then
                Dim dic As IDictionary(Of String, String) = myEntity.Get(Of IDictionary(Of String, String))(myField)
                For Each kvP As KeyValuePair(Of String, String) In dic
                    Dim prop As New PropertyData
                    prop.propertyName = kvP.Key
                    prop.propertyValue = kvP.Value
                    result.Add(prop)
                Next
            End If

        Next
        Return result


    End Function

    ''' <summary>
    ''' Like GetProperties, but covers every schema on the element, recognised or not. Results are
    ''' keyed by the lower-case schema GUID string.
    ''' </summary>
    Public Shared Function GetProperties1(element As Element) As Dictionary(Of String, List(Of PropertyData))
        Dim result As New Dictionary(Of String, List(Of PropertyData))
        If element.GetEntitySchemaGuids().Count = 0 Then
            Return result
        End If
        For Each myGuid As Guid In element.GetEntitySchemaGuids()
            Dim mySchema As Schema = Schema.Lookup(myGuid)
            If mySchema Is Nothing Then Continue For
            Dim myEntity As Entity = element.GetEntity(mySchema)
            If myEntity Is Nothing OrElse myEntity.Schema Is Nothing Then
                Continue For
            End If
            Dim item As New List(Of PropertyData)
            For Each myField As Field In mySchema.ListFields()
                If myField.ContainerType = ContainerType.Simple Then
                    Dim prop As New PropertyData
                    prop.propertyName = myField.FieldName
                    prop.propertyValue = myEntity.Get(Of String)(myField)
                    item.Add(prop)
                ElseIf myField.ContainerType = ContainerType.Map Then
                    Dim dic As IDictionary(Of String, String) = myEntity.Get(Of IDictionary(Of String, String))(myField)
                    For Each kvP As KeyValuePair(Of String, String) In dic
                        Dim prop As New PropertyData
                        prop.propertyName = kvP.Key
                        prop.propertyValue = kvP.Value
                        item.Add(prop)
                    Next
                End If

            Next

            result.Add(myGuid.ToString, item)

        Next


        Return result
    End Function

    ''' <summary>
    ''' Returns RevitClass.RevitFloorList when it already holds levels, so the levels passed in are
    ''' ignored then. Otherwise it builds the floor list from the given levels, or from all levels
    ''' when none are given.
    ''' </summary>
    Public Shared Function GetRevitFloor(doc As Document, listLevels As List(Of Element)) As List(Of FloorDefinition)

        If RevitClass.RevitFloorList IsNot Nothing AndAlso RevitClass.RevitFloorList.Count > 0 Then
            Return RevitClass.RevitFloorList
        End If

        If listLevels Is Nothing Then
            Dim m_Collect As New FilteredElementCollector(doc)
            listLevels = CType(m_Collect.OfClass(GetType(Level)).ToElements(), List(Of Element))
        End If

        Return GetNewRevitFloor(doc, listLevels)

    End Function

    ''' <summary>
    ''' Builds floor records from levels, with elevation in metres and the number read from each
    ''' level's stored property. If any level has a number, only the numbered levels are kept. If
    ''' none has one, every level is numbered by elevation. The numbers are then made consecutive by
    ''' SortFloorIndex and assigned in elevation order.
    ''' </summary>
    Private Shared Function GetNewRevitFloor(doc As Document, listAllLevels As IList(Of Element)) As List(Of FloorDefinition)

        Dim listAllWithFloor As New List(Of FloorDefinition)
        Dim listAllNoFloor As New List(Of FloorDefinition)
        If listAllLevels IsNot Nothing Then
            For Each ele As Element In listAllLevels

                Dim myLevel As Level = CType(ele, Level)
                Dim floorStr As String = GetPropertyValue(ele, "E0F8EDB3-DB52-4cf0-8C96-39B3E82B3EB6", doc)
                Dim rfinfo = New FloorDefinition()
                ' Revit gives elevations in feet; 0.3048 converts them to metres, rounded to 3
                ' places. For example, 10 ft becomes 3.048.
                rfinfo.mElevation = Math.Round(myLevel.Elevation * 0.3048, 3)
                rfinfo.mName = myLevel.Name
                rfinfo.mElementId = myLevel.Id
                If floorStr IsNot Nothing Then

                    If floorStr.Length > 0 Then
                        rfinfo.Number = floorStr
                        listAllWithFloor.Add(rfinfo)
                    Else
                        listAllNoFloor.Add(rfinfo)
                    End If
                Else
                    listAllNoFloor.Add(rfinfo)
                End If
            Next
        End If
        ' When no level is numbered, BiaoGaoLevelBind sorts and numbers them all. Otherwise it
        ' only sorts, and unnumbered levels are left out of the result.
        If listAllWithFloor.Count = 0 Then

            BiaoGaoLevelBind(listAllNoFloor, False)
            listAllWithFloor = listAllNoFloor
        Else

            BiaoGaoLevelBind(listAllWithFloor, True)
        End If
        ' Each Number string is converted to Integer here, so stored numbers must be numeric.
        Dim listIndex As New List(Of Integer)
        For Each rfl As FloorDefinition In listAllWithFloor
            listIndex.Add(rfl.Number)
        Next

        SortFloorIndex(listIndex)

        For i As Integer = 0 To listAllWithFloor.Count - 1
            listAllWithFloor(i).Number = listIndex(i).ToString()
        Next
        Return listAllWithFloor


    End Function

    ''' <summary>
    ''' Sorts the numbers, keeps the smallest and makes each next one the previous plus one,
    ''' skipping 0. For example, [2,7,9] gives [2,3,4], [-3,4,8] gives [-3,-2,-1], and [-1,5] gives
    ''' [-1,1].
    ''' </summary>
    Public Shared Sub SortFloorIndex(listIndex As List(Of Integer))

        listIndex.Sort()
        For indexSort As Integer = 1 To listIndex.Count - 1

            ' 0 can only come from -1 + 1. Setting it to 1 makes the sequence jump from -1
            ' straight to 1.
            listIndex(indexSort) = listIndex(indexSort - 1) + 1
            If listIndex(indexSort) = 0 Then
                listIndex(indexSort) = 1

            End If
        Next


    End Sub

    ''' <summary>
    ''' Same as the two-argument overload, but it always collects all levels itself.
    ''' </summary>
    Public Shared Function GetRevitFloor(doc As Document) As List(Of FloorDefinition)

        If RevitClass.RevitFloorList IsNot Nothing AndAlso RevitClass.RevitFloorList.Count > 0 Then
            Return RevitClass.RevitFloorList
        End If
        Dim listAllLevels As IList(Of Element) = Nothing

        Dim m_Collect As New FilteredElementCollector(doc)

        listAllLevels = m_Collect.OfClass(GetType(Level)).ToElements()

        Return GetNewRevitFloor(doc, listAllLevels)

    End Function
    '2020.1.26 编号更新
    Private Shared Sub BiaoGaoLevelBind(ByRef existinglevels As List(Of FloorDefinition), bSortOnly As Boolean)
        ' Sorts the levels by elevation and, unless bSortOnly is set, numbers them. Levels below
        ' zero count up to -1, and levels at or above zero count from 1. For example, elevations
        ' [-6,-3,0,3] get "-2", "-1", "1", "2".
        Dim belowNumber As Integer = 0
        Dim tempFloor As New FloorDefinition
        If existinglevels.Count > 0 Then
            ' This bubble sort orders the levels by ascending elevation in place. With bSortOnly True the
            ' method stops after sorting and keeps the existing numbers.
            For i As Integer = 0 To existinglevels.Count - 1
                For m As Integer = 0 To existinglevels.Count - i - 2
                    If existinglevels(m + 1).mElevation < existinglevels(m).mElevation Then
                        tempFloor = existinglevels(m)
                        existinglevels(m) = existinglevels(m + 1)
                        existinglevels(m + 1) = tempFloor
                        If i = existinglevels.Count - 1 Then tempFloor = existinglevels(m + 1)
                    End If
                Next
            Next
        End If
        If bSortOnly Then Return
        ' belowNumber starts at minus the count of negative levels, so the lowest level gets the
        ' most negative number and the last one below zero gets -1.
        For i As Integer = 0 To existinglevels.Count - 1
            If existinglevels(i).mElevation < 0 Then

                belowNumber -= 1
            End If
        Next
        If existinglevels.Count > 0 Then
            ' An elevation of exactly 0 counts as above ground and gets 1.
            Dim aboveNumber As Integer = 1
            For i As Integer = 0 To existinglevels.Count - 1
                If existinglevels(i).mElevation >= 0 Then
                    existinglevels(i).Number = aboveNumber.ToString()
                    aboveNumber += 1
                Else
                    existinglevels(i).Number = belowNumber.ToString()
                    belowNumber += 1
                End If
            Next
        End If


    End Sub
    ''' <summary>
    ''' Collects each distinct non-blank floor number stored on levels, keyed by itself. They come
    ''' back in collector order, without sorting or renumbering.
    ''' </summary>
    Public Shared Function Get_Revit_AllFloorNumber(doc As Document) As Collection
        Dim pCol As New Collection
        Dim m_Collect As New FilteredElementCollector(doc)
        m_Collect.OfClass(GetType(Level))

        Dim listAllWithFloor As New List(Of FloorDefinition)
        For Each ele As Element In m_Collect.ToElements()
            Dim myLevel As Level = CType(ele, Level)
            Dim floorStr As String = GetPropertyValue(ele, "E0F8EDB3-DB52-4cf0-8C96-39B3E82B3EB6", doc)
            If String.IsNullOrWhiteSpace(floorStr) Then Continue For
            If floorStr.Length > 0 Then

                If Not pCol.Contains(floorStr) Then
                    pCol.Add(floorStr, floorStr)
                End If


            End If
        Next
        Return pCol
    End Function

    ''' <summary>
    ''' Returns every ElementType in the document, of all categories.
    ''' </summary>
    Public Shared Function GetClassItemTypeAll(m_doc As Document) As List(Of Element)
        Dim FilElementcollector As List(Of Element) = New List(Of Element)
        Dim collector As Autodesk.Revit.DB.FilteredElementCollector = _
        New Autodesk.Revit.DB.FilteredElementCollector(m_doc)
        Dim filteredCollector As Autodesk.Revit.DB.FilteredElementCollector = _
                collector.OfClass(GetType(Autodesk.Revit.DB.ElementType))
        Dim elementCollector As IList(Of Element) = filteredCollector.ToElements()
        Return elementCollector.ToList
    End Function

    ''' <summary>
    ''' Same as GetPropertyValue, with doc and name in the other order.
    ''' </summary>
    Public Shared Function GetProperValue(element As Element, doc As Document, name As String) As String

        Return RevitDBOClass.GetPropertyValue(element, name, doc)

    End Function
    ''' <summary>
    ''' Same as the recognised-schema SetPropertyValue, with the arguments in another order. The
    ''' caller must have a transaction open.
    ''' </summary>
    Public Shared Sub SetProperValue(element As Element, doc As Document, name As String, value As String)

        RevitDBOClass.SetPropertyValue(element, name, value, doc)

    End Sub

End Class
