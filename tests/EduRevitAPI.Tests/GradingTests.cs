/*
 * Exercises the grading of student models against teacher models. Each test writes small XML model
 * files into a per-run temp folder and opens them through one shared Revit Application. It then
 * checks the scores and error strings returned by ScoreCalculate, AlgorithmClass and
 * GetElementClass. Grading tests first build a package with the teacher API, holding topics whose
 * zip carries the teacher model under "All", and then open it as the student with topic 1 active.
 * That student application is the one the grading code and the command test reach afterwards, and
 * tests reset AlgorithmClass.ErrorDic or set ScoreCalculate.Tdoc before the call they check.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Windows;
using EduAPI;
using EduAPI.Core;
using EduAPI.DB;
using EduAPI.External;
using Xunit;

// Grading keeps its documents, offset and errors in statics, and EduModule.EduApp is process-wide.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace EduRevitAPI.Tests
{
    public class GradingTests
    {
        /// <summary>
        /// One Application shared by every test in the class; each document opened by Model belongs
        /// to it, and the command test wraps this same instance in its ExternalCommandData.
        /// </summary>
        static readonly Autodesk.Revit.ApplicationServices.Application Revit = new Autodesk.Revit.ApplicationServices.Application();
        /// <summary>
        /// A fresh folder per test run, named by a GUID, so files from earlier runs never collide
        /// with these.
        /// </summary>
        static readonly string Dir = Path.Combine(Path.GetTempPath(), "edurevit-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Boxes are min x, y, z then max x, y, z in feet. B1 is 10 × 1 × 10, a volume of 100, and
        /// B2 is the same box moved 20 along x, so the two never overlap.
        /// </summary>
        const string B1 = "0 0 0 10 1 10", B2 = "20 0 0 30 1 10";

        /// <summary>
        /// Runs once before the first test; the copy is skipped when the system folder already has
        /// a WorkPlace.exe, so an existing one is kept.
        /// </summary>
        static GradingTests()
        {
            // The folder exists before any model or package file is written into it.
            Directory.CreateDirectory(Dir);
            // GetWorkPlaceVersion reads WorkPlace.exe of the system folder: stand a versioned assembly there.
            if (!File.Exists(EduModule.SystemPath + "WorkPlace.exe"))
                File.Copy(typeof(Newtonsoft.Json.JsonConvert).Assembly.Location, EduModule.SystemPath + "WorkPlace.exe");
        }

        // Model files of the stand-in, written as its XML.
        static string El(int id, string cls, string cat, string attrs = "", string inner = "") =>
            $"<element id='{id}' class='{cls}'{(cat == null ? "" : $" category='{cat}'")} {attrs}>{inner}</element>";
        /// <summary>
        /// The type attribute is written only for a positive id, so the default -1 leaves the wall
        /// without a type; name is always written, empty by default.
        /// </summary>
        static string Wall(int id, string box, string name = "", int type = -1, string inner = "") =>
            El(id, "Wall", "OST_Walls", $"name='{name}' box='{box}'" + (type > 0 ? $" type='{type}'" : ""), inner);
        /// <summary>
        /// Each parameter is written with String storage, whatever its value looks like.
        /// </summary>
        static string Par(string name, string value) => $"<param name='{name}' storage='String' value='{value}'/>";
        /// <summary>
        /// Each call writes a new, uniquely named .rvt file holding the given elements under one
        /// model root and returns its path; with no elements it yields an empty model.
        /// </summary>
        static string ModelFile(params string[] elements)
        {
            var path = Path.Combine(Dir, Guid.NewGuid().ToString("N") + ".rvt");
            File.WriteAllText(path, "<model>" + string.Join("", elements) + "</model>");
            return path;
        }
        /// <summary>
        /// Opens a freshly written file, so two calls with the same elements still give two
        /// distinct documents.
        /// </summary>
        static Document Model(params string[] elements) => Revit.OpenDocumentFile(ModelFile(elements));
        /// <summary>
        /// Splits on commas only, without trimming: "2,构件过滤_关键字过滤,外墙" becomes three entries, so a
        /// keyword that itself holds a comma has to be put into a list by hand.
        /// </summary>
        static List<string> L(string codes) => codes.Split(',').ToList();
        static int[] Ids(IEnumerable<ElementId> ids) => ids.Select(i => i.IntegerValue).ToArray();

        /// <summary>
        /// Builds one question: an algorithm code, the comma list of type codes, the keyword, the
        /// full score and the teacher element ids it is counted against.
        /// </summary>
        static TopicQuestion Q(int algorithm, string types, string name, double score, params int[] ids) =>
            new TopicQuestion { CorrespondingAlgorithm = algorithm, InstanceTypeStr = L(types), ElementName = name, ScoreValue = score, ElementId = ids.ToList() };

        // A topic holding the teacher model.
        static DbToptip Topic(string teacherModel, params TopicQuestion[] questions)
        {
            // VerifyName is the verify that VerifyToptip runs for this topic.
            var db = new DbToptip { TopicName = "T", VerifyName = "ScoreCalculate" };
            var group = new TopicGroup { QuestionNumber = 1 };
            group.TopicDetails.AddRange(questions);
            db.XmlDb.TopicInfos.TopicDetails.Add(group);
            // The teacher model goes into the topic zip under the entry "All"; removing that entry
            // leaves a topic with no model to link.
            db.Zip.AddStream("All", new MemoryStream(File.ReadAllBytes(teacherModel)));
            return db;
        }

        // A package made by the teacher API, opened by the student with topic 1 active.
        static StuApplication Package(params DbToptip[] topics)
        {
            var path = Path.Combine(Dir, Guid.NewGuid().ToString("N") + ".cxp");
            TeaApplication.NewProject(path, 2022);
            var tea = TeaApplication.CreateForRevit(path);
            // Topics are added in argument order, so the first argument is topic 1, the one
            // SetActivityDbToptip(1) makes active.
            foreach (var db in topics)
                tea.AddTopicDb(db);
            // The teacher side is saved and disposed before the student side opens the same path.
            tea.SaveProject();
            tea.Dispose();
            // Each call gives a new student application, and grading afterwards works on that
            // newest package.
            var stu = StuApplication.CreateForRevit(path);
            stu.SetActivityDbToptip(1);
            return stu;
        }

        [Fact]
        public void ScoreCalculateFunc_GradesEveryQuestionAgainstTheLinkedTeacherModel()
        {
            // The name question carries no keyword.
            Package(Topic(ModelFile(Wall(1, B1), Wall(2, B2)), Q(5, "2", "墙", 10, 1, 2), Q(8, "2", "墙", 6, 1, 2), Q(1, "2", "墙", 4)));
            // One student wall lying on teacher wall 1's box, under a different id.
            var doc = Model(Wall(5, B1));
            var items = new ScoreCalculate(doc, Revit).ScoreCalculateFunc();
            // Question 1 counts one wall against two ids, 10 × 1/2 = 5. Question 2 finds teacher
            // wall 1 but not wall 2, 6 × 1/2 = 3. Question 3 has no ids and keeps its full 4.
            Assert.Equal(new[] { 5.0, 3.0, 4.0 }, items.Select(i => i.Score));
            Assert.Equal(new[] { 10.0, 6.0, 4.0 }, items.Select(i => i.FullScore));
            // The first two strings follow the formats of QuantityComparison and
            // FindElementBySolid further down; a full mark gives an empty string.
            Assert.Equal(new[] { "墙;1个,", "缺失；1个,", "" }, items.Select(i => i.Error));
            Assert.All(items, i => Assert.Equal(1, i.TopicId));
            // The missing element is listed under its teacher id 2.
            Assert.Equal(new[] { 2 }, items[1].ErrorDic["缺失；"]);
            // The link and the exported teacher model are gone again.
            Assert.Empty(new FilteredElementCollector(doc).OfClass(typeof(RevitLinkInstance)));
            Assert.False(File.Exists(EduModule.SystemPath + "EduTemp.rvt"));
            // A topic with no teacher model to link is graded all the same, and not against the last one.
            var noModel = Topic(ModelFile(), Q(5, "2", "墙", 10, 1, 2));
            noModel.Zip.Remove("All");
            // Topic 1 links a teacher wall and asks algorithm 31 for 5 points; the model-less
            // topic comes second.
            Package(Topic(ModelFile(Wall(1, B1)), Q(31, "2", "墙", 5)), noModel);
            // One item per topic of the newer package, both scoring 5.
            Assert.Equal(new[] { 5.0, 5.0 }, new ScoreCalculate(doc, Revit).ScoreCalculateFunc().Select(i => i.Score));
            // Tdoc ends null once grading is done, so no teacher document is left for a later
            // call.
            Assert.Null(ScoreCalculate.Tdoc);
        }

        [Fact]
        public void VerifyToptip_GradesTheActiveTopicWithTheConfiguredVerify()
        {
            // Topic 1 is fully right, topic 2 is not.
            var stu = Package(Topic(ModelFile(Wall(1, B1)), Q(31, "2", "墙", 5)), Topic(ModelFile(), Q(5, "2", "墙", 10, 1, 2)));
            // Besides the wall, the model holds a ViewFamilyType of the three-dimensional family;
            // after VerifyToptip the document holds exactly one View3D.
            var doc = Model(Wall(5, B1), El(9, "ViewFamilyType", null, "view-family='ThreeDimensional'"));
            var context = new ActivityContext(stu) { Document = doc };
            // Only topic 1, the active one, is graded; it scores full, so the verify passes.
            Assert.True(stu.VerifyToptip(context));
            Assert.Single(new FilteredElementCollector(doc).OfClass(typeof(View3D)));
            // ScoreCalculateVerify on the same context passes as well, while an empty model fails
            // it.
            Assert.True(new ScoreCalculateVerify().Excute(context));
            Assert.False(new ScoreCalculateVerify().Excute(new ActivityContext(stu) { Document = Model() }));
        }

        [Fact]
        public void QuantityAndName_KeepTheShareFound()
        {
            var doc = Model(Wall(1, B1, "A-墙"), Wall(2, B2, "A-墙"), Wall(3, B1, "B-墙"), Wall(4, B2, "A"));
            // Four walls against three ids keep the full 7.5, so more elements than ids never push
            // the score past the full mark.
            Assert.Equal(Tuple.Create(7.5, ""), AlgorithmClass.QuantityComparison(doc, L("2"), new List<int> { 1, 2, 3 }, 7.5));
            // Four walls against eight ids: 10 × 4/8 = 5, and the error names the shortfall of 4.
            Assert.Equal(Tuple.Create(5.0, "墙;4个,"), AlgorithmClass.QuantityComparison(doc, L("2"), Enumerable.Range(1, 8).ToList(), 10));
            // The keyword is trimmed to "A", which three of the four names hold, so 8 × 3/4 = 6
            // with the type named once as "墙,". With "B-|A-" the three names with a dash match
            // instead and the bare "A" fails, again giving 6.
            Assert.Equal(Tuple.Create(6.0, "墙,"), AlgorithmClass.NameComparison_ExactMatch(doc, L("2"), " A ", 8));
            // Alternatives: a name holding either counts.
            Assert.Equal(Tuple.Create(6.0, "墙,"), AlgorithmClass.NameComparison_ExactMatch(doc, L("2"), "B-|A-", 8));
        }

        [Fact]
        public void ProjectInfoAndElementExists_AllOrNothing()
        {
            // A ProjectInfo whose Client Name carries the given text; the calls below look it up
            // under the key "客户名称".
            string Info(string client) => El(7, "ProjectInfo", "OST_ProjectInformation", "", Par("Client Name", client));
            Document teacher = Model(Info("甲方")), student = Model(Info("甲方"), Wall(1, B1, "A-墙"), Wall(2, B2, "B"));
            // Teacher and student both hold "甲方": full 4 and an empty error.
            Assert.Equal(Tuple.Create(4.0, ""), AlgorithmClass.ProjectInfo_ExactMatch(student, teacher, "客户名称", "客户名称", 4));
            // A key that names no field is the expected text itself.
            Assert.Equal(Tuple.Create(4.0, ""), AlgorithmClass.ProjectInfo_ExactMatch(student, Model(Info("乙方")), "客户名称", "甲方", 4));
            // A student value unlike the teacher's scores 0 and puts the key into the error.
            Assert.Equal(Tuple.Create(0.0, "客户名称；"), AlgorithmClass.ProjectInfo_ExactMatch(Model(Info("乙方")), teacher, "客户名称", "客户名称", 4));
            // Type "2" with keyword "墙" finds the walls and earns the full 5.
            Assert.Equal(5.0, AlgorithmClass.ElementExists(student, L("2"), 5, "墙").Item1);
            // With "C" as the fifth argument the check scores 0 and reports "墙；"; there is no
            // partial score.
            Assert.Equal(Tuple.Create(0.0, "墙；"), AlgorithmClass.ElementExists(student, L("2"), 5, "墙", "C"));
            // The walls are named "A-墙" and "B": "B" as the sixth argument earns the 5, while "A"
            // earns 0.
            Assert.Equal(5.0, AlgorithmClass.ElementExists(student, L("2"), 5, "墙", "", "B").Item1);
            Assert.Equal(0.0, AlgorithmClass.ElementExists(student, L("2"), 5, "墙", "", "A").Item1);
        }

        [Fact]
        public void LevelComparison_CountsATeacherLevelOnceSoADuplicateHidesNoMissingLevel()
        {
            var teacher = Model(El(1, "Level", "OST_Levels", "elevation='0'"), El(2, "Level", "OST_Levels", "elevation='10'"));
            var student = Model(El(1, "Level", "OST_Levels", "elevation='0'"), El(2, "Level", "OST_Levels", "elevation='0.005'"));
            // Reset here so that only this call's entries are checked.
            AlgorithmClass.ErrorDic = new Dictionary<string, List<int>>();
            // Both student levels lie at about 0 (0 and 0.005), yet teacher level 0 is counted
            // once. Teacher level 2 at 10 stays unmatched: 10 × 1/2 = 5, with one missing.
            Assert.Equal(Tuple.Create(5.0, "标高对应标高不存在或错误;1个,"), AlgorithmClass.LevelComparison(student, teacher, L("25"), new List<int> { 1, 2 }, 10));
            Assert.Equal(new[] { 2 }, AlgorithmClass.ErrorDic["标高对应标高不存在或错误;"]);
        }

        [Fact]
        public void FindElementBySolid_MatchesByOverlapAndScoresEveryKeyword()
        {
            var teacher = Model(Wall(1, B1, "", -1, Par("Mark", "A") + Par("Comments", "x")), Wall(2, B2));
            // 95% of the first teacher wall overlaps, 85% of the second.
            var student = Model(Wall(5, "0.5 0 0 10.5 1 10", "", -1, Par("Mark", "A") + Par("Comments", "y")), Wall(6, "21.5 0 0 31.5 1 10"));
            AlgorithmClass.ErrorDic = new Dictionary<string, List<int>>();
            // Wall 5 is B1 moved 0.5 along x, an overlap of 9.5 × 1 × 10 = 95 of 100. Wall 6 is B2
            // moved 1.5, 85 of 100. Only teacher wall 1 counts as found, so 10 × 1/2 = 5.
            Assert.Equal(Tuple.Create(5.0, "缺失；1个,"), AlgorithmClass.FindElementBySolid(student, teacher, new List<int> { 1, 2 }, 10, "墙"));
            Assert.Equal(new[] { 2 }, AlgorithmClass.ErrorDic["缺失；"]);
            // One teacher wall, two keywords, one passing: half the score.
            AlgorithmClass.ErrorDic = new Dictionary<string, List<int>>();
            // Mode 2 with keywords "Mark,Comments" on teacher wall 1: Mark "A" matches, but
            // Comments "x" against "y" does not, so 10 × 1/2 = 5. Each keyword reports how many
            // walls failed it.
            Assert.Equal(Tuple.Create(5.0, "0个,Mark缺失；,1个,Comments缺失；"), AlgorithmClass.FindElementBySolid(student, teacher, new List<int> { 1 }, 10, "墙", 2, "Mark,Comments"));
            Assert.Equal(new[] { 1 }, AlgorithmClass.ErrorDic["Comments缺失；"]);
            // Each keyword's count is taken from the total: 5 − 3 = 2 for 高度 and 5 − 5 = 0 for 宽度,
            // joined in the order given.
            Assert.Equal("2个,高度缺失；,0个,宽度缺失；", AlgorithmClass.GetErrorStr(5, new Dictionary<string, int> { { "高度", 3 }, { "宽度", 5 } }));
        }

        [Fact]
        public void FindElementByBox_ComparesTheNearestWallsTypeMaterialColourAndOutline()
        {
            string Mat(int id, string name, string rgb) => El(id, "Material", "OST_Materials", $"name='{name}' color='{rgb}'");
            // A wall type with one finish layer of the given material, plus a Fire parameter.
            string WallType(int id, int mat, string fire) => El(id, "WallType", null, "", $"<layer width='1' function='Finish1' material='{mat}'/>" + Par("Fire", fire));
            var teacher = Model(Mat(21, "砖", "200 0 0"), WallType(11, 21, "1h"), Wall(1, B1, "", 11), Wall(2, B2, "", 11));
            // Wall 5 fits teacher wall 1 (wall 7 crosses its box too, farther off); wall 6 differs from wall 2
            // in every respect and lies 0.3 ft (91 mm) aside, beyond the 50 mm band of the outline.
            var student = Model(Mat(21, "砖", "208 0 0"), Mat(22, "石", "211 0 0"), WallType(11, 21, "1h"), WallType(12, 22, "2h"),
                Wall(5, B1, "", 11), Wall(6, "20.3 0 0 30.3 1 10", "", 12), Wall(7, "5 0 0 15 1 10", "", 12));
            // Each round checks one aspect: mode 4 material, 6 colour, 2 the type parameter Fire
            // and 8 outline. Wall 5 passes and wall 6 fails each time, so 10 × 1/2 = 5. For
            // colour, a red of 208 against 200 passes while 211 fails.
            foreach (var (mode, key, isType) in new[] { (4, "材质", false), (6, "颜色", false), (2, "Fire", true), (8, "轮廓", false) })
            {
                // A fresh ErrorDic each round, so the id list belongs to this mode alone.
                AlgorithmClass.ErrorDic = new Dictionary<string, List<int>>();
                Assert.Equal(Tuple.Create(5.0, "1个," + key + "缺失；"), AlgorithmClass.FindElementByBox(student, teacher, new List<int> { 1, 2 }, 10, "墙", mode, key, isType));
                Assert.Equal(new[] { 2 }, AlgorithmClass.ErrorDic[key + "缺失；"]);
            }
            // Two keywords over two walls, three of four passing.
            Assert.Equal(7.5, AlgorithmClass.FindElementByBox(student, teacher, new List<int> { 1, 2 }, 10, "墙", 2, "Fire,Y", true).Item1);
        }

        [Fact]
        public void DimensionOnViewExists_CountsViewsWithDimensions()
        {
            // Two plan views, with one dimension placed in view 30.
            var doc = Model(El(30, "ViewPlan", "OST_Views"), El(31, "ViewPlan", "OST_Views"), El(32, "Dimension", "OST_Dimensions", "view='30'"));
            // One of the two views carries a dimension: 10 × 1/2 = 5, and the error appends
            // "数量缺失；" to the keyword.
            Assert.Equal(Tuple.Create(5.0, "平面标注数量缺失；"), AlgorithmClass.DimensionOnViewExists(doc, L("21"), new List<int> { 1, 2 }, 10, "平面标注"));
            // With no dimension at all the score is 0 and the error is the keyword alone.
            Assert.Equal(Tuple.Create(0.0, "平面标注；"), AlgorithmClass.DimensionOnViewExists(Model(El(30, "ViewPlan", "OST_Views")), L("21"), new List<int> { 1 }, 10, "平面标注"));
        }

        [Fact]
        public void ChangeKeyWords_FillsTheStudentsPlaceholders()
        {
            // ChangeKeyWords reads the user and exam info from the student application this
            // creates.
            var stu = Package(Topic(ModelFile()));
            stu.ProjectDb.UserInfo = new UserInfo { Id = "07", Name = "张三", IDNumber = "110", Grade = "三" };
            stu.ProjectDb.ExamInfo.StartTimer = "08:00";
            // Each placeholder becomes its value; the outer spaces are trimmed, while the one
            // between placeholders stays.
            Assert.Equal("07张三110 08:00三", AlgorithmClass.ChangeKeyWords(" <%学号%><%姓名%><%身份证%> <%考试开始时间%><%年级%> "));
        }

        [Fact]
        public void Alignment_MovesTheStudentModelOntoTheTeacherGrids()
        {
            // A horizontal and a vertical grid crossing at (dx + 5, dy, z); the teacher's lie higher.
            string[] Grids(int dx, int dy, int z) => new[] { El(1, "Grid", "OST_Grids", $"line='{dx} {dy} {z} {dx + 30} {dy} {z}'"), El(2, "Grid", "OST_Grids", $"line='{dx + 5} {dy - 5} {z} {dx + 5} {dy + 20} {z}'") };
            // Tdoc is set by hand; the teacher crossing lies at (15, 5, 3).
            ScoreCalculate.Tdoc = Model(Grids(10, 5, 3));
            // The student crossing lies at (7, 1, 0), next to wall 5 whose box min is the origin.
            var student = Model(Grids(2, 1, 0).Append(Wall(5, "0 0 0 1 1 1")).ToArray());
            var grading = new ScoreCalculate(student, Revit);
            Assert.True(grading.CalculateOriginAndMove());
            // The offset is teacher minus student crossing in plan, (15 − 7, 5 − 1) = (8, 4), with
            // z kept at 0 although the teacher grids lie 3 higher.
            Assert.True(AlgorithmClass.MovePt.IsAlmostEqualTo(new XYZ(8, 4, 0)));
            grading.MoveAllEle();
            // MoveAllEle shifts by MovePt, taking wall 5's box min from the origin to (8, 4, 0).
            Assert.True(student.GetElement(new ElementId(5)).get_BoundingBox(null).Min.IsAlmostEqualTo(new XYZ(8, 4, 0)));
            // A model without grids gives no crossing, and the call returns false.
            Assert.False(new ScoreCalculate(Model(), Revit).CalculateOriginAndMove());
            // The grid check takes a student grid lying right on the teacher's.
            Assert.Equal(Tuple.Create(5.0, ""), AlgorithmClass.CorrectlyAxis(Model(Grids(2, 1, 0)), Model(Grids(2, 1, 0)), L("20"), 5, "轴网"));
        }

        [Fact]
        public void ElementQueries_FilterByKeywordTypeBoxAndSolid()
        {
            // Two wall types and three walls named 外墙A, 内墙B and 外墙B.
            var doc = Model(El(11, "WallType", null), El(12, "WallType", null), Wall(1, B1, "外墙A", 11), Wall(2, B2, "内墙B", 12), Wall(3, "40 0 0 50 1 10", "外墙B", 11));
            // A single keyword is a list of one, in both overloads.
            Assert.Equal(new[] { 1, 3 }, Ids(GetElementClass.GetAllElementIdByList(doc, L("2,构件过滤_关键字过滤,外墙"))));
            // The string overload splits the same way and finds walls 1 and 3, whose names hold
            // 外墙.
            Assert.Equal(new[] { 1, 3 }, Ids(GetElementClass.GetAllElementIdByEnum(doc, "2,构件过滤_关键字过滤,外墙")));
            // A further keyword narrows the match, since both have to be in the name, leaving 外墙B.
            Assert.Equal(new[] { 3 }, Ids(GetElementClass.GetAllElementIdByEnum(doc, "2,构件过滤_关键字过滤,外墙,B")));
            // Inside one list entry the comma also means every keyword: 墙 and B both hold for 内墙B
            // and 外墙B.
            Assert.Equal(new[] { 2, 3 }, Ids(GetElementClass.GetAllElementIdByList(doc, new List<string> { "2", "构件过滤_关键字过滤", "墙,B" })));
            // A bar means either one: 外墙A holds A and 内墙B holds 内, while 外墙B holds neither.
            Assert.Equal(new[] { 1, 2 }, Ids(GetElementClass.GetAllElementIdByList(doc, L("2,构件过滤_关键字过滤,A|内"))));
            // 构件过滤_包含关键字 without a keyword returns the two wall types, not the walls.
            Assert.Equal(new[] { 11, 12 }, Ids(GetElementClass.GetAllElementIdByList(doc, L("2,构件过滤_包含关键字"))));
            // The other model's wall 9 spans x from 25 to 26, inside B2, so wall 2 is returned.
            Assert.Equal(new[] { 2 }, GetElementClass.GetStudentElement(doc, Model(Wall(9, "25 0 0 26 1 1")), 9).Select(e => e.Id.IntegerValue));
            // B1's solid has a volume of 10 × 1 × 10 = 100, compared to six decimals.
            Assert.Equal(100.0, GetElementClass.GetSolidFromInstance(doc, doc.GetElement(new ElementId(1))).Single().Volume, 6);
        }

        [Fact]
        public void OpenDocumentFile_OpensTheFileWithNoDocumentActive()
        {
            // A separate Application with no document open.
            var uiApp = new UIApplication(new Autodesk.Revit.ApplicationServices.Application());
            var path = ModelFile();
            // The call returns false here, and afterwards the file is the active document.
            Assert.False(RevitHelper.OpenDocumentFile(uiApp, path));
            Assert.Equal(path, uiApp.ActiveUIDocument.Document.PathName);
        }

        /// <summary>
        /// Records what the base class hands to Execute: the EduApplication, the active ribbon tab
        /// name and whether a form named 学生窗体 is open.
        /// </summary>
        class StudentCommand : RevitConmmadBase
        {
            public EduApplication App;
            public string Tab;
            public bool FormOpen;
            public override void Execute(ExternalCommandData commandData, EduApplication eduApp)
            {
                App = eduApp;
                Tab = GetActivtyTabName();
                FormOpen = IsFormOpen(new System.Windows.Forms.Form { Name = "学生窗体" });
            }
        }

        [Fact]
        public void StudentCommand_RunsThroughRevitConmmadBase()
        {
            var stu = Package(Topic(ModelFile()));
            var doc = Model();
            // The active tab is titled 建筑-墙; the command reads back only the part before the dash.
            var tab = new RibbonTab { Id = "建筑-墙", Title = "建筑-墙" };
            ComponentManager.Ribbon.Tabs.Add(tab);
            tab.IsActive = true;
            // Shown so that IsFormOpen finds a form of that name; it is closed at the end.
            var form = new System.Windows.Forms.Form { Name = "学生窗体", ShowInTaskbar = false };
            form.Show();
            var command = new StudentCommand();
            var message = "";
            // The base Execute runs with the shared Application wrapped and calls the override.
            Assert.Equal(Result.Succeeded, command.Execute(new ExternalCommandData(new UIApplication(Revit)), ref message, new ElementSet()));
            Assert.Same(stu, command.App);
            // The base has put doc, the document opened just before, into EduRevitApi.doc.
            Assert.Same(doc, EduRevitApi.doc);
            Assert.Equal("建筑", command.Tab);
            // A form of that name is open.
            Assert.True(command.FormOpen);
            form.Close();
        }
    }
}
