Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports RevitLib
Imports System.Xml.Linq
Imports Xunit

' Jobs 18-21 of RevitLib on documents of the Revit stand-in. Every TaskDialog is answered through
' DialogBoxShowing, so none opens.
Public Class RevitLibTests
    Implements IDisposable
    ''' <summary>
    ''' These are shared by all tests, while xUnit builds a new instance for each test; the
    ''' constructor hooks this instance's Answer to the shared ui, and Dispose unhooks it again.
    ''' </summary>
    Shared ReadOnly app As New Autodesk.Revit.ApplicationServices.Application()
    Shared ReadOnly ui As New UIApplication(app)
    ReadOnly files As New List(Of String)
    ''' <summary>
    ''' Ids of the dialogs that Answer closed during this test; the failure-handler test counts
    ''' them.
    ''' </summary>
    ReadOnly dialogs As New List(Of String)
    ''' <summary>
    ''' Passed to SetPropertyValue as the property that holds a level's floor number.
    ''' </summary>
    Const FloorNo = "E0F8EDB3-DB52-4cf0-8C96-39B3E82B3EB6"
    ''' <summary>
    ''' Every model starts with these elements: levels L1 at elevation 0 and L2 at 10, wall type 3,
    ''' text note type 4, plan view 5 on level 1, column family 6 and its type 7. Tests reach them
    ''' by id through E.
    ''' </summary>
    Const Base = "<element id='1' class='Level' name='L1' category='OST_Levels' elevation='0'/>" &
        "<element id='2' class='Level' name='L2' category='OST_Levels' elevation='10'/>" &
        "<element id='3' class='WallType' name='常规' family-name='系统墙' category='OST_Walls'><layer width='0.5'/></element>" &
        "<element id='4' class='TextNoteType' name='3.5mm' category='OST_TextNotes'/>" &
        "<element id='5' class='ViewPlan' name='Plan' level='1'/>" &
        "<element id='6' class='Family' name='柱' category='OST_StructuralColumns'/>" &
        "<element id='7' class='FamilySymbol' name='C' family='6' category='OST_StructuralColumns'/>"

    Sub New()
        AddHandler ui.DialogBoxShowing, AddressOf Answer
    End Sub

    Sub Answer(sender As Object, e As Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs)
        dialogs.Add(e.DialogId)
        ' Closing the dialog lets the running call carry on with no user present.
        e.OverrideResult(TaskDialogResult.Close)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler ui.DialogBoxShowing, AddressOf Answer
        For Each f In files
            IO.File.Delete(f)
        Next
    End Sub

    ' A model of the stand-in with the base elements and extra, its properties set up from GuidPara.xml.
    Function Open(Optional extra As String = "") As Document
        ' A GUID file name keeps each opened model apart, and the path is kept so that Dispose can
        ' delete it.
        Dim p = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".rvt")
        IO.File.WriteAllText(p, "<model>" & Base & extra & "</model>")
        files.Add(p)
        Dim doc = app.OpenDocumentFile(p)
        ' Each model is prepared from GuidPara.xml in the library folder before any test reads its
        ' properties.
        RevitDBOClass.NewInitProPerties(doc, SysPath & "\Data\GuidPara.xml")
        Return doc
    End Function

    Shared Sub Tx(doc As Document, work As Action)
        ' Model changes need an open transaction, and updaters and failure handlers act when it
        ' commits, so every change in these tests goes through Tx.
        Dim t As New Transaction(doc, "test")
        t.Start()
        work()
        t.Commit()
    End Sub

    Shared Function E(doc As Document, id As Integer) As Element
        Return doc.GetElement(New ElementId(id))
    End Function

    Shared Function Prop(el As Element, name As String) As String
        ' Reads through RevitDBOClass, which gives "" for a property that no entity holds.
        Return RevitDBOClass.GetPropertyValue(el, name, el.Document)
    End Function

    <Fact>
    Public Sub Job18_InitPropertiesMovesOldDataThenReadsAndWrites()
        Const old = "fdb31e2d-2a61-4408-a32d-360f94c8b52a", cur = "a7c5a5da-ef0b-4746-a02c-e6f0d596d7df" ' 构造柱's ClassGuid and guid
        Dim Wall = Function(id As Integer, g As String) String.Format("<schema guid='{1}' name='LX'><field name='ZGProperties' container='Map'/></schema>" &
                       "<element id='{0}' class='WallType' name='旧{0}' family-name='系统墙' category='OST_Walls'><entity schema='{1}'>" &
                       "<field name='ZGProperties'><item key='gzaBH' value='HPB300'/></field></entity></element>", id, g)
        Dim doc = Open(Wall(9, old))
        Dim w = E(doc, 9)
        ' Opening the model moved the wall type's data off the old schema, so that schema is gone
        ' from the document while gzaBH still reads HPB300 and ZGCODE reads 构造柱.
        Assert.Null(Schema.Lookup(New Guid(old)))
        Assert.Equal("HPB300", Prop(w, "gzaBH"))
        Assert.Equal("构造柱", Prop(w, "ZGCODE"))
        ' A property absent from the old data can be written and then reads back.
        Tx(doc, Sub() RevitDBOClass.SetPropertyValue(w, "ylgGJ", "8@200", doc))
        Assert.Equal("8@200", Prop(w, "ylgGJ"))
        ' beside data already on the current schema, the old data is not copied and so not erased
        Dim part = Open(Wall(9, old) & Wall(10, cur))
        ' GetProperties with the old GUID still finds the wall's value on that schema.
        Assert.Equal("HPB300", RevitDBOClass.GetProperties(E(part, 9), old).Single().propertyValue)
        ' with no text type to copy, the 5D type is not made, and its transaction is only rolled back
        Tx(part, Sub() part.Delete(New ElementId(4)))
        ' Called outside Tx, since it manages its own transaction; the test passes if it returns
        ' without throwing.
        RevitDBOClass.Add5DProjectProperty(part)
    End Sub

    <Fact>
    Public Sub PropertyLookup_SimpleFieldThenMapThenClassDefault()
        Dim doc = Open()
        Dim g = Guid.NewGuid()
        RevitDBOClass.GuidList.Add(g.ToString())
        Dim col As New Collection
        col.Add(New PropertyData With {.propertyName = "A", .propertyValue = "simple"}, "A")
        ' The schema built from col has a simple field A and a Map field ZGProperties, the map
        ' marked by valueType 2.
        col.Add(New PropertyData With {.propertyName = "ZGProperties", .valueType = 2}, "ZGProperties")
        Dim ent = RevitDBOClass.NewSchemaBuilder(doc, col, g.ToString())
        ' The map repeats A and adds B and ClassGuid, so the reads below show which source wins.
        ent.Set(Of IDictionary(Of String, String))("ZGProperties", New Dictionary(Of String, String) From {{"A", "map"}, {"B", "mapB"}, {"ClassGuid", "基础"}})
        Dim w = E(doc, 3)
        Tx(doc, Sub() RevitDBOClass.AddProperty(w, ent))
        ' A simple field is read before the map, so A gives "simple" and not "map"; B exists only
        ' in the map; ZGCODE reads the map's ClassGuid value; an unknown name gives "".
        Assert.Equal("simple", Prop(w, "A"))
        Assert.Equal("mapB", Prop(w, "B"))
        Assert.Equal("基础", Prop(w, "ZGCODE"))
        Assert.Equal("", Prop(w, "none"))
        Dim a = Guid.NewGuid()
        RevitDBOClass.GuidList.Add(a.ToString())
        ' A second model whose schema has an Array field L holding one item.
        Dim doc2 = Open("<schema guid='" & a.ToString() & "' name='A'><field name='L' container='Array'/></schema><element id='9' class='WallType' name='列' " &
                        "family-name='系统墙' category='OST_Walls'><entity schema='" & a.ToString() & "'><field name='L'><item value='x'/></field></entity></element>")
        Dim arr = E(doc2, 9)
        Assert.Equal({"x"}, RevitDBOClass.GetPropertyArrayValue(arr, "L"))
        ' Setting the array replaces its items rather than adding to them: {"x"} becomes {"y",
        ' "z"}.
        Tx(doc2, Sub() RevitDBOClass.SetPropertyArrayValue(arr, "L", New List(Of String) From {"y", "z"}))
        Assert.Equal({"y", "z"}, RevitDBOClass.GetPropertyArrayValue(arr, "L"))
    End Sub

    <Fact>
    Public Sub Properties5D_TypeHeldValueIsWrittenToTheType()
        Dim doc = Open()
        RevitDBOClass.InitProPerties_5D(doc)
        ' Add5DProjectProperty makes the text type named 定制 that carries the 5D schema; the
        ' schema's GUID is then taken as the type's first entity GUID.
        RevitDBOClass.Add5DProjectProperty(doc)
        Dim t = New FilteredElementCollector(doc).OfClass(GetType(TextNoteType)).First(Function(x) x.Name = "定制")
        Dim sg = t.GetEntitySchemaGuids()(0)
        Dim note As Element = Nothing
        Tx(doc, Sub()
                    note = CreateDetailElement.NewTextNote(doc, doc.ActiveView, t, XYZ.Zero, 0, 1, 0, "x")
                    ' The note receives a copy of the type's entity before any value is set, so
                    ' both start with empty fields.
                    RevitDBOClass.AddProperty(note, t.GetEntity(Schema.Lookup(sg)))
                    RevitDBOClass.SetPropertyValue(note, "ProjectName", "P1", sg, doc)
                    RevitDBOClass.SetPropertyValue(note, "gzNameFullPath", "N1", sg, doc)
                End Sub)
        Dim F = Function(el As Element, n As String) el.GetEntity(Schema.Lookup(sg)).Get(Of String)(n)
        ' ProjectName went to the type and gzNameFullPath stayed on the note: the type reads P1
        ' and "", and the note reads "" and N1.
        Assert.Equal({"P1", "", "", "N1"}, {F(t, "ProjectName"), F(note, "ProjectName"), F(t, "gzNameFullPath"), F(note, "gzNameFullPath")})
    End Sub

    <Fact>
    Public Sub ListPropertyData_TakesTheEntityOfTheTypeCode()
        Dim doc = Open("<element id='8' class='FamilyInstance' type='7' level='1' category='OST_StructuralColumns' point='0 0 0'/>")
        Dim lx As List(Of PropertyData) = Nothing
        Tx(doc, Sub()
                    ' The type gets the 窗台 entity and its instance gets the 基础 one.
                    RevitDBOClass.AddProperty(E(doc, 7), RevitDBOClass.GetEntity("窗台", doc))
                    RevitDBOClass.AddProperty(E(doc, 8), RevitDBOClass.GetEntity("基础", doc))
                    lx = RevitDBOClass.GetListPropeyData(E(doc, 8), doc)
                End Sub)
        ' GetListPropeyData reports the type's code, and afterwards the instance itself reads 窗台,
        ' so its own 基础 entity was replaced.
        Assert.Equal("窗台", lx.First(Function(p) p.propertyName = "ZGCODE").propertyValue)
        Assert.Equal("窗台", Prop(E(doc, 8), "ZGCODE"))
        ' a type code with no entity to take leaves the instance's own entity in place
        Tx(doc, Sub()
                    RevitDBOClass.SetPropertyValue(E(doc, 7), "ZGCODE", "未知", doc)
                    lx = RevitDBOClass.GetListPropeyData(E(doc, 8), doc)
                End Sub)
        Assert.Equal({"窗台", "窗台"}, {Prop(E(doc, 8), "ZGCODE"), lx.First(Function(p) p.propertyName = "ZGCODE").propertyValue})
    End Sub

    <Fact>
    Public Sub Job19_FloorsAreNumberedFromElevations()
        Dim doc = Open("<element id='8' class='Level' name='B1' category='OST_Levels' elevation='-10'/>" &
                       "<element id='9' class='Level' name='L3' category='OST_Levels' elevation='20'/>")
        ' RevitFloorList is a shared cache that GetRevitFloor returns while it is not empty, so it
        ' is emptied first to make these levels be read.
        RevitFloorClass.ClearFloorLevels()
        Dim floors = RevitDBOClass.GetRevitFloor(doc)
        ' Levels below zero count down from -1 and the rest count up from 1, with no floor 0; L2
        ' at 10 feet is stored as 10 × 0.3048 = 3.048 metres.
        Assert.Equal({"B1:-1", "L1:1", "L2:2", "L3:3"}, floors.Select(Function(f) f.mName & ":" & f.Number))
        Assert.Equal(3.048, floors(2).mElevation)
        Dim dic As New Dictionary(Of String, FloorDefinition)
        RevitDBOClass.loadFloorInformation(doc, dic)
        ' Each key is the number, a tab, then the floor's own elevation and the next floor's, in
        ' metres to one decimal: -10 feet gives -3.0 and 20 feet gives 6.1. L3 has no floor above
        ' it and gets no key.
        Assert.Equal({"-1:" & vbTab & "-3.0~~~0.0m", "1:" & vbTab & "0.0~~~3.0m", "2:" & vbTab & "3.0~~~6.1m"}, dic.Keys)
        ' Only levels given a floor number are counted; none has one here, while the next test
        ' sets two and counts 2.
        Assert.Equal(0, RevitDBOClass.Get_Revit_AllFloorNumber(doc).Count)
    End Sub

    <Fact>
    Public Sub Floors_OnlyNumberedLevelsKeptAndRenumberedFromTheLowest()
        Dim doc = Open("<element id='9' class='Level' name='L3' category='OST_Levels' elevation='20'/>")
        Tx(doc, Sub()
                    For Each n In {"7", "5"}
                        ' Sets 7 on L3 (id 9) and 5 on L2 (id 2), each after it is given the 标高
                        ' entity; L1 gets nothing.
                        Dim lv = E(doc, If(n = "7", 9, 2))
                        RevitDBOClass.AddProperty(lv, RevitDBOClass.GetEntity("标高", doc))
                        RevitDBOClass.SetPropertyValue(lv, FloorNo, n, doc)
                    Next
                End Sub)
        RevitFloorClass.ClearFloorLevels()
        ' L1 has no number and is dropped; the lowest number, 5, is kept and the next follows on
        ' from it, so L3's 7 becomes 6.
        Assert.Equal({"L2:5", "L3:6"}, RevitDBOClass.GetRevitFloor(doc).Select(Function(f) f.mName & ":" & f.Number))
        Assert.Equal(2, RevitDBOClass.Get_Revit_AllFloorNumber(doc).Count)
        Dim idx As New List(Of Integer) From {4, -1, 3}
        ' The list is reordered in place: -1 stays, and 3 and 4 become 1 and 2.
        RevitDBOClass.SortFloorIndex(idx)
        Assert.Equal({-1, 1, 2}, idx)
    End Sub

    <Fact>
    Public Sub Job20_CreatesTypesFromFamilyFilesAndPlacesElements()
        Dim doc = Open("<element id='20' class='Family' name='甲' category='OST_StructuralFraming'><model family='true'><familyparam name='b' storage='Double'/><familyparam name='h' storage='Double'/></model></element><element id='21' class='Family' name='乙' category='OST_StructuralColumns'/>" &
                       "<element id='22' class='Family' name='丙' category='OST_StructuralColumns'/><element id='23' class='Family' name='装饰结构框柱' category='OST_StructuralColumns'/>")
        Dim l1 = CType(E(doc, 1), Level), l2 = CType(E(doc, 2), Level)
        Dim sym As FamilySymbol = Nothing, beam As FamilySymbol = Nothing, red As TextNoteType = Nothing, made As FamilySymbol() = Nothing
        Dim ids As New List(Of ElementId)
        Tx(doc, Sub()
                    ' 0.5 and 0.6 feet are 152.4 and 182.88 mm, which the type name shows rounded
                    ' as 152*183.
                    sym = CreateDetailElement.NewGzzType(doc, 0.5, 0.6)
                    ' The column spans L1 to L2, so its bounding box tops out at L2's elevation,
                    ' 10.
                    ids.Add(CreateDetailElement.NewColumn(doc, sym, XYZ.Zero, 0, l1, l2))
                    ' This column, 0.1 from the first and with the last argument True, yields
                    ' Nothing and adds no instance, while the one 5 away is placed; so two
                    ' FamilyInstances exist afterwards.
                    ids.Add(CreateDetailElement.NewColumn(doc, sym, New XYZ(0.1, 0, 0), 0, l1, l2, 0, 0, True))
                    ids.Add(CreateDetailElement.NewColumn(doc, sym, New XYZ(5, 0, 0), 0, l1, l2, 0, 0, True))
                    ' 0.82 and 1.64 feet are about 250 and 500 mm; the name uses the rounded
                    ' millimetres, and parameter b then holds 250 mm back in feet, 0.82021.
                    beam = CreateDetailElement.NewBeamType(doc, "框架柱", "KL", 0.82, 1.64)
                    ' The type name takes the next free number, 字1, and LINE_COLOR holds the 255
                    ' passed in.
                    red = CreateDetailElement.NewTextNoteType(doc, "字", 255)
                    CreateDetailElement.NewTextNote(doc, doc.ActiveView, E(doc, 4), XYZ.Zero, Math.PI / 2, 1, TextAlignFlags.TEF_ALIGN_CENTER, "t")
                    ' families with no types get one made in the family editor, then copied
                    made = {CreateDetailElement.NewBeamType(doc, "甲", "L", 0.82, 1.64), CreateDetailElement.NewColumnType_R(doc, "乙", "R", 1, True),
                            CreateDetailElement.NewDLJCType_JX(doc, "丙", "J", 1, 1, True), CreateDetailElement.NewDecorateJsjType(doc)}
                End Sub)
        Assert.Equal({"L矩形截面250*500mm", "R1", "J1", "混合结构-构件样式1"}, made.Select(Function(t) t.Name))
        Assert.Equal("UNTRACED FAMILY INSTANCE", New ElementClass().IdentifyElement(E(doc, ids(0).IntegerValue)))
        Assert.Equal("框152*183mm", sym.Name)
        Assert.Equal("构造柱", Prop(sym, "ZGCODE"))
        Assert.Equal(10.0, E(doc, ids(0).IntegerValue).get_BoundingBox(Nothing).Max.Z)
        Assert.Null(ids(1))
        Assert.Equal(2, New FilteredElementCollector(doc).OfClass(GetType(FamilyInstance)).ToElements().Count)
        Assert.Equal({"KL矩形截面250*500mm", "0.82021"}, {beam.Name, beam.LookupParameter("b").AsDouble().ToString("f5")})
        Assert.Equal({"字1", "255"}, {red.Name, red.get_Parameter(BuiltInParameter.LINE_COLOR).AsInteger().ToString()})
        Dim square As New CurveArray
        For Each pts In {({0, 0, 1, 0}), ({1, 0, 1, 1}), ({1, 1, 0, 1}), ({0, 1, 0, 0})}
            square.Append(Line.CreateBound(New XYZ(pts(0), pts(1), 0), New XYZ(pts(2), pts(3), 0)))
        Next
        ' A unit square drawn as four lines is the outline for the outline-based types below.
        Dim yx = CreateDetailElement.NewColumnType_YX(doc, app, square, "300X300")
        ' The X in 300X300 becomes an underscore in the family name, and a second call with the
        ' same name returns the very same type.
        Assert.Equal("楼板超高-300_300", yx.Family.Name)
        Assert.Same(yx, CreateDetailElement.NewColumnType_YX(doc, app, square, "300X300"))
        Dim dl = CreateDetailElement.NewDLJCType_YX(doc, app, square, "J1")
        Dim footing As ElementId = Nothing
        Tx(doc, Sub() footing = CreateDetailElement.NewDLJC(doc, dl, XYZ.Zero, 0, l1))
        ' The footing type's family is named after J1, and the footing placed on L1 reaches down
        ' to -1.476.
        Assert.Equal({"叠落基础-J1", "-1.476"}, {dl.Family.Name, E(doc, footing.IntegerValue).get_BoundingBox(Nothing).Min.Z.ToString("f3")})
        doc.Save() ' the text note keeps its turn in the model file
        ' Read back from the saved file, the rotation attribute equals π/2 to 9 digits.
        Assert.Equal(Math.PI / 2, Val(XElement.Load(doc.PathName).<element>.Single(Function(x) x.@class = "TextNote").@rotation), 9)
    End Sub

    <Fact>
    Public Sub DuplicatesTakeTheNextFreeNumber()
        Dim doc = Open()
        Dim names As New List(Of String)
        Tx(doc, Sub()
                    ' Each new type takes the next free number after its base name: 墙1, then 墙2,
                    ' then 常规1 for the copy of 常规.
                    names.Add(CreateDetailElement.NewWallType(doc, "墙", 0.3).Name)
                    names.Add(CreateDetailElement.NewWallType(doc, "墙", 0.3).Name)
                    Dim coll As New Collection
                    coll.Add(E(doc, 3), "常规")
                    Dim t As ElementType = Nothing
                    CreateDetailElement.ElementTypeDuplicate(coll, Nothing, t, "常规")
                    names.Add(t.Name)
                    RevitDBOClass.AddProperty(E(doc, 3), RevitDBOClass.GetEntity("基础", doc))
                End Sub)
        ' Copying type 3 under the base name 墙 skips the taken 墙1 and 墙2, and the copy keeps the
        ' 基础 entity that was added to its source.
        Dim copy = CreateDetailElement.CopyElementType(doc, E(doc, 3), "墙")
        Assert.Equal({"墙1", "墙2", "常规1", "墙3"}, names.Append(copy.Name))
        Assert.Equal("基础", Prop(copy, "ZGCODE"))
    End Sub

    <Fact>
    Public Sub GridDimension_EachGridUsesItsOwnEnd()
        ' Grid 9 runs from Y 100 down to 0, opposite to grid 8, yet both ends of the dimension
        ' line come out at Y 5, so it lies level across the two grids.
        Dim doc = Open("<element id='8' class='Grid' category='OST_Grids' line='0 0 0 0 100 0'/>" &
                       "<element id='9' class='Grid' category='OST_Grids' line='10 100 0 10 0 0'/>")
        Dim id As ElementId = Nothing
        Tx(doc, Sub() id = CreateDetailElement.NewGridDim(doc, E(doc, 8), E(doc, 9), 0, 1))
        Dim c = CType(E(doc, id.IntegerValue), Dimension).Curve
        Assert.Equal({5.0, 5.0}, {c.GetEndPoint(0).Y, c.GetEndPoint(1).Y})
    End Sub

    ' Nothing unregisters an updater, so a trigger must leave the other tests' elements alone.
    Shared Sub Register(u As IUpdater, filter As ElementFilter)
        UpdaterRegistry.RegisterUpdater(u, False)
        ' Each updater fires on additions, on any change and on deletions of the elements its
        ' filter passes.
        For Each change In {Element.GetChangeTypeElementAddition(), Element.GetChangeTypeAny(), Element.GetChangeTypeElementDeletion()}
            UpdaterRegistry.AddTrigger(u.GetUpdaterId(), filter, change)
        Next
    End Sub

    <Fact>
    Public Sub Job21_UpdatersReactWhenTransactionsCommit()
        Dim doc = Open()
        Dim aid As New AddInId(Guid.NewGuid())
        Dim lineIds As New List(Of ElementId), made As New List(Of ElementId)
        ' ElementUpdater watches walls and LineUpdater watches model lines, sharing lineIds with
        ' the test.
        Register(New ElementUpdater(aid), New ElementClassFilter(GetType(Wall)))
        Register(New LineUpdater(aid, lineIds), New ElementClassFilter(GetType(ModelLine)))
        Dim w1 As Wall = Nothing, w2 As Wall = Nothing, sp As SketchPlane = Nothing
        Tx(doc, Sub()
                    sp = SketchPlane.Create(doc, New Reference(E(doc, 1)))
                    RevitDBOClass.AddProperty(E(doc, 3), RevitDBOClass.GetEntity("基础", doc))
                    RevitDBOClass.SetPropertyValue(E(doc, 3), "gzNameFullPath", "AT", doc)
                    ' Type 3 is the model's only wall type, and it has just been given the 基础
                    ' entity and gzNameFullPath AT.
                    w1 = Wall.Create(doc, Line.CreateBound(XYZ.Zero, New XYZ(10, 0, 0)), New ElementId(1), False)
                    w2 = Wall.Create(doc, Line.CreateBound(New XYZ(10, 0, 0), New XYZ(10, 10, 0)), New ElementId(1), False)
                    JoinGeometryUtils.JoinGeometry(doc, w1, w2)
                    For Each x In {1, 2}
                        made.Add(doc.Create.NewModelCurve(Line.CreateBound(XYZ.Zero, New XYZ(x, 1, 0)), sp).Id)
                    Next
                End Sub)
        ' the drawn walls are unjoined, and walls of a finish type lose both end joins
        Assert.Empty(JoinGeometryUtils.GetJoinedElements(doc, w1))
        Assert.False(WallUtils.IsWallJoinAllowedAtEnd(w1, 0) OrElse WallUtils.IsWallJoinAllowedAtEnd(w1, 1))
        ' LineUpdater added each new line's id in the order the lines were made.
        Assert.Equal(made, lineIds)
        ' Deleting made(0) in a committed transaction takes its id out of lineIds.
        Tx(doc, Sub() doc.Delete(made(0)))
        Assert.Equal({made(1)}, lineIds)

        ModelLineUpdater.RegisterUpdater(aid)
        Dim drawn As ElementId = Nothing, drawnLine As Element = Nothing
        AddHandler ModelLineUpdater.elementUpdater.ModelLineCreated, Sub(ml) drawn = ml.Id
        ' IsActive is shared state, so Finally turns it off even if the transaction throws,
        ' leaving later tests' lines alone.
        ModelLineUpdater.IsActive = True
        Try
            Tx(doc, Sub() drawnLine = doc.Create.NewModelCurve(Line.CreateBound(XYZ.Zero, New XYZ(3, 0, 0)), sp))
        Finally
            ModelLineUpdater.IsActive = False
        End Try
        Assert.Equal(drawnLine.Id, drawn)
        ' The created event reported the line's id, yet the line is gone after the commit and
        ' lineIds is unchanged.
        Assert.Null(doc.GetElement(drawnLine.Id))
        Assert.Equal({made(1)}, lineIds)
    End Sub

    <Fact>
    Public Sub ElementParameterUpdater_KeepsEntitiesInStepWithTypes()
        Dim fams = ""
        For Each f In {"基础", "窗台", "过梁"}
            ' Ids come from the length of the text built so far, 20 and 21 on the first pass and
            ' larger as fams grows, so no two elements share an id.
            fams &= String.Format("<element id='{0}' class='Family' name='{1}' category='OST_Furniture'/><element id='{2}' class='FamilySymbol' name='T' family='{0}' category='OST_Furniture'/>", fams.Length + 20, f, fams.Length + 21)
        Next
        Dim doc = Open(fams)
        Register(New ElementParameterUpdater(New AddInId(Guid.NewGuid())), New ElementCategoryFilter(New ElementId(BuiltInCategory.OST_Furniture)))
        Dim syms = New FilteredElementCollector(doc).OfClass(GetType(FamilySymbol)).Cast(Of FamilySymbol).Where(Function(s) s.Name = "T").ToList()
        Dim dups As New List(Of Element)
        ' Duplicating inside a committed transaction sets off the updater on the new types.
        Tx(doc, Sub() dups.AddRange(syms.Select(Function(s) s.Duplicate("T2"))))
        ' each custom family gets the entity of its own name
        Assert.Equal(syms.Select(Function(s) s.Family.Name), dups.Select(Function(d) Prop(d, "ZGCODE")))
        Dim inst As FamilyInstance = Nothing
        ' An instance of the 基础 family's duplicate, placed on L1, also gets 基础.
        Tx(doc, Sub() inst = doc.Create.NewFamilyInstance(XYZ.Zero, dups(0), E(doc, 1), StructuralType.Column))
        Assert.Equal("基础", Prop(inst, "ZGCODE"))
        ' moved after its type lost the entity, the instance loses its own
        Tx(doc, Sub() RevitDBOClass.ClearProperty(dups(0)))
        ' The type's entity is cleared in one transaction and the instance is moved in another;
        ' the move is what strips the instance's entity.
        Tx(doc, Sub() ElementTransformUtils.MoveElements(doc, {inst.Id}, New XYZ(1, 0, 0)))
        Assert.Empty(inst.GetEntitySchemaGuids())
        ' A dummy floor goes into the shared cache, and deleting the instance empties the cache.
        RevitClass.RevitFloorList.Add(New FloorDefinition)
        Tx(doc, Sub() doc.Delete(inst.Id))
        Assert.Empty(RevitClass.RevitFloorList)
    End Sub

    <Fact>
    Public Sub FailureHandler_DeletesFailingElementsOrCancels()
        Dim doc = Open()
        Dim Run = Function(kind As TransactionFailureProcessing) As Element()
                      Dim t As New Transaction(doc, "f")
                      t.Start()
                      t.SetFailureHandlingOptions(t.GetFailureHandlingOptions().SetFailuresPreprocessor(New FailureHandler(kind)))
                      ' good stands on L1; flat stands on L2 with its top offset set to 0.
                      Dim good = doc.Create.NewFamilyInstance(XYZ.Zero, E(doc, 7), E(doc, 1), StructuralType.Column)
                      Dim flat = doc.Create.NewFamilyInstance(New XYZ(5, 0, 0), E(doc, 7), E(doc, 2), StructuralType.Column)
                      flat.get_Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM).Set(0.0)
                      t.Commit()
                      Return {doc.GetElement(good.Id), doc.GetElement(flat.Id)}
                  End Function
        ' Delete removes only the failing column and commits the rest.
        Dim deleted = Run(TransactionFailureProcessing.Delete)
        Assert.NotNull(deleted(0))
        Assert.Null(deleted(1))
        ' Cancel rolls the whole transaction back, so neither column exists.
        Assert.Equal({Nothing, Nothing}, Run(TransactionFailureProcessing.Cancel))
        ' Two dialogs were answered across the two runs.
        Assert.Equal(2, dialogs.Count)
    End Sub

    <Fact>
    Public Sub CommandManager_RunsTheLatestQueuedCommandOnce()
        RevitCommandManager.Init()
        Dim ran As New List(Of Object)
        RevitCommandManager.SendCommand(Sub(a, args) ran.Add(args(0)), "first")
        RevitCommandManager.SendCommand(Sub(a, args) ran.Add(args(0)), "second")
        ' Sending only queues the command; nothing runs until ExecutePending.
        Assert.Empty(ran)
        ' One command ran, the later one: the second send replaced the first.
        Assert.Equal(1, ExternalEvent.ExecutePending(ui))
        Assert.Equal({"second"}, ran)
        RevitCommandManager.SendCommand(Sub(a, args) Throw New InvalidOperationException("bad model"))
        ' The exception does not reach the test; its message is kept in LastError.
        ExternalEvent.ExecutePending(ui)
        Assert.StartsWith("bad model", RevitCommandManager.LastError)
    End Sub
End Class
