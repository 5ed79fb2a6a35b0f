/*
 * Grades a student Revit document against a teacher document, one check per public method. Each
 * scoring method takes a full score and returns a Tuple of that score, scaled down by how much of
 * the check failed, and an error fragment. The checks cover element counts, names, project
 * information, element existence, dimension views, level elevations, matched geometry with keyword
 * comparisons, and grids. Element matching takes candidates from GetElementClass.GetStudentElement
 * and picks one either by solid overlap (IsSameElement) or by nearest bounding-box centre.
 * ComparisonElemnet then compares the chosen pair per keyword. Per-element failures also go into
 * the shared static ErrorDic, which no member here clears, so it keeps growing across calls.
 */
using Autodesk.Revit.DB.Structure;
using CadLib;
using Graphics2DLib;
using GraphicsMathLib;
using System;
using System.Collections.Generic;
using System.Linq;
namespace EduRevitAPI
{
    /// <summary>
    /// Every member is static, so all callers share the fields below and the error dictionary
    /// across documents and calls.
    /// </summary>
    public class AlgorithmClass
    {
        /// <summary>
        /// Maps an error message to the element ids it was raised for. LevelComparison and the two
        /// FindElementBy methods record teacher element ids here, so a caller can locate each
        /// failure in the teacher model.
        /// </summary>
        public static Dictionary<string, List<int>> ErrorDic = new Dictionary<string, List<int>>();

        public static Autodesk.Revit.DB.View3D V3D;

        public static Autodesk.Revit.DB.XYZ MovePt = new Autodesk.Revit.DB.XYZ();
        public static double PlaneContourJudgmentCoefficient = 50.0;
        /// <summary>
        /// Per-channel tolerance used in ComparisonElemnet case 6. Example: teacher red 200 against
        /// student red 208 is within 10 and passes; 211 fails the whole colour.
        /// </summary>
        public static double ColorJudgmentCoefficient = 10.0;
        /// <summary>
        /// 与标准元素对比时可接受的误差百分比
        /// </summary>
        public static double JudgmentCoefficient = 0.9;//	A	S/T	图元体积比，越接近1，两个图元越接近
        /// <summary>
        /// 添加错误信息到字典中
        /// </summary>
        public static void AddErrorInfo(string errorString, int id)
        {
            // Creates the list the first time a message is seen, then appends the id. Repeated
            // calls with the same message and id keep duplicates.
            if (!ErrorDic.ContainsKey(errorString))
            {
                ErrorDic.Add(errorString, new List<int>());
            }
            ErrorDic[errorString].Add(id);
        }
        #region 算法相关
        /// <summary>
        /// 元素数量判断
        /// </summary>
        public static Tuple<double, string> QuantityComparison(Autodesk.Revit.DB.Document doc, List<string> pInstanceTypeStr,
           List<int> TeacherEleId, double pScoreValue)
        {
            // The score is reduced only when the student has fewer elements than the teacher;
            // extra student elements cost nothing. An empty teacher list never enters the branch,
            // so the full score is returned.
            double GetScoreValue = pScoreValue;
            string GetError = "";
            List<Autodesk.Revit.DB.ElementId> StudentEleIdLlist = GetElementClass.GetAllElementIdByList(doc, pInstanceTypeStr);
            if (StudentEleIdLlist.Count < TeacherEleId.Count)
            {
                // Proportional score. Example: teacher 4 elements, student 3, full score 10 gives
                // 10 × 3/4 = 7.5.
                GetScoreValue = GetScoreValue * ((double)StudentEleIdLlist.Count / (double)TeacherEleId.Count);
                // The category label comes from GetElementEnumString on the category strings
                // parsed as ints, so a non-numeric entry throws FormatException here. The count
                // appended is how many elements are missing.
                GetError = GetElementClass.GetElementEnumString(pInstanceTypeStr.Select(x => int.Parse(x)).ToList()) + ";" + (TeacherEleId.Count - StudentEleIdLlist.Count) + "个,";
            }
            return Tuple.Create(GetScoreValue, GetError);
        }
        /// <summary>
        ///名称判断：相同
        /// </summary>
        public static Tuple<double, string> NameComparison_ExactMatch(Autodesk.Revit.DB.Document doc, List<string> pInstanceTypeStr, string pAnswerKeywords, double pScoreValue)
        {
            double GetScoreValue = pScoreValue;
            string GetError = "";
            //获取学生源元素对应的Element集合
            List<Autodesk.Revit.DB.ElementId> StudentEleIdLlist = GetElementClass.GetAllElementIdByList(doc, pInstanceTypeStr);
            // Placeholders in the answer are replaced with the current user's and exam's values
            // before matching.
            string AnswerKey = ChangeKeyWords(pAnswerKeywords);
            List<string> AllKey = new List<string> { AnswerKey };
            // '|' is checked first, so a key containing both separators is split only on '|', and
            // its parts may still contain commas.
            if (AnswerKey.Contains("|"))
            {
                AllKey = AnswerKey.Split('|').ToList();
            }
            else if (AnswerKey.Contains(","))
            {
                AllKey = AnswerKey.Split(',').ToList();
            }
            int CorrectNumber = 0;
            foreach (Autodesk.Revit.DB.ElementId id in StudentEleIdLlist)
            {
                Autodesk.Revit.DB.Element ele = doc.GetElement(id);
                // A key split on '|' or ',' lists alternatives: a name containing any one of them
                // counts.
                if (AllKey.Any(x => ele.Name.Trim().Contains(x)))
                {
                    CorrectNumber++;
                }
            }
            // The score is the fraction of student elements whose name holds a key. Example: 5
            // elements with 4 matching gives 4/5 of the score. With no student elements both
            // counts are 0, the branch is skipped, and the full score is returned.
            if (CorrectNumber < StudentEleIdLlist.Count)
            {
                GetScoreValue = GetScoreValue * ((double)CorrectNumber / StudentEleIdLlist.Count);
                GetError = GetElementClass.GetElementEnumString(pInstanceTypeStr.Select(x => int.Parse(x)).ToList()) + ",";
            }
            return Tuple.Create<double, string>(GetScoreValue, GetError);
        }
        /// <summary>
        /// 项目信息判断：相同
        /// </summary>
        public static Tuple<double, string> ProjectInfo_ExactMatch(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Document Tdoc, string ElementName, string pAnswerKeywords, double pScoreValue)
        {
            double GetScoreValue = pScoreValue;
            string GetError = "";
            Autodesk.Revit.DB.ProjectInfo StuProInfo = doc.ProjectInformation;
            Autodesk.Revit.DB.ProjectInfo MasProInfo = Tdoc.ProjectInformation;
            // The student value is read by the field name in ElementName. The teacher value is
            // read through GetTProjectString, which treats the answer keywords as a field name. If
            // that lookup gives an empty string, the keyword text itself is used as the expected
            // literal.
            string StuStr = GetProjectString(ElementName, StuProInfo);
            string MasStr = GetTProjectString(pAnswerKeywords, MasProInfo);
            // All or nothing: any difference in the string zeroes the score.
            if (StuStr != MasStr)
            {
                GetScoreValue = 0;
                GetError = ElementName + "；";
            }
            return Tuple.Create<double, string>(GetScoreValue, GetError);
        }
        /// <summary>
        ///图元是否存在判断：相同
        /// </summary>
        public static Tuple<double, string> ElementExists(Autodesk.Revit.DB.Document doc, List<string> pInstanceTypeStr
            , double pScoreValue, string ElementName, string ContainKeywords = "", string SameKeywords = "")
        {
            double GetScoreValue = pScoreValue;
            string GetError = "";
            List<Autodesk.Revit.DB.ElementId> StudentEleIdLlist = GetElementClass.GetAllElementIdByList(doc, pInstanceTypeStr);
            // The two filters are optional and apply in sequence: first a substring filter on the
            // name, then an exact-name filter on what remains.
            if (ContainKeywords != "")
            {
                StudentEleIdLlist = StudentEleIdLlist.Where(x => doc.GetElement(x).Name.Contains(ContainKeywords)).ToList();
            }
            if (SameKeywords != "")
            {
                StudentEleIdLlist = StudentEleIdLlist.Where(x => doc.GetElement(x).Name == (SameKeywords)).ToList();
            }
            // The score is zeroed only when no element survives the filters; one match is enough
            // for the full score.
            if (StudentEleIdLlist.Count == 0)
            {
                GetScoreValue = 0;
                GetError = ElementName + "；";
            }
            return Tuple.Create<double, string>(GetScoreValue, GetError);
        }
        /// <summary>
        ///立面标注图元是否存在判断：相同
        /// </summary>
        public static Tuple<double, string> DimensionOnViewExists(Autodesk.Revit.DB.Document doc, List<string> pInstanceTypeStr
          , List<int> TeacherEleId, double pScoreValue, string ElementName)
        {
            double GetScoreValue = pScoreValue;
            string GetError = "";
            List<Autodesk.Revit.DB.ElementId> StudentEleIdLlist = GetElementClass.GetAllElementIdByList(doc, pInstanceTypeStr);
            Dictionary<int, List<Autodesk.Revit.DB.ElementId>> DimOnViewDic = new Dictionary<int, List<Autodesk.Revit.DB.ElementId>>();
            // The dictionary from GetDimensionOnView is counted by its keys. No keys zeroes the
            // score; fewer keys than teacher ids scales it by keys/teacher count.
            DimOnViewDic = GetElementClass.GetDimensionOnView(doc, StudentEleIdLlist);
            if (DimOnViewDic.Count == 0)
            {
                GetScoreValue = 0;
                GetError = ElementName + "；";
            }
            else if (DimOnViewDic.Count < TeacherEleId.Count)
            {
                // Example: 2 keys against 4 teacher ids halves the score.
                GetScoreValue *= (double)DimOnViewDic.Count / (double)TeacherEleId.Count;
                GetError = ElementName + "数量缺失；";
            }
            return Tuple.Create<double, string>(GetScoreValue, GetError);
        }
        /// <summary>
        ///标高比较
        /// </summary>
        public static Tuple<double, string> LevelComparison(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Document Tdoc, List<string> pInstanceTypeStr
            , List<int> TeacherEleId, double pScoreValue)
        {
            double GetScoreValue = pScoreValue;
            string GetError = "";
            List<Autodesk.Revit.DB.ElementId> StudentEleIdLlist = GetElementClass.GetAllElementIdByList(doc, pInstanceTypeStr);
            int matchedCount = 0;
            // Each teacher id must resolve to a Level in the teacher document, and each student id
            // to a Level in the student document. Otherwise the cast throws InvalidCastException.
            // Student levels are not consumed, so one student level can satisfy several teacher
            // levels at the same elevation.
            foreach (int id in TeacherEleId)
            {
                bool isFind = false;
                var teacherLevel = (Autodesk.Revit.DB.Level)Tdoc.GetElement(new Autodesk.Revit.DB.ElementId(id));
                foreach (Autodesk.Revit.DB.ElementId sId in StudentEleIdLlist)
                {
                    var studentLevel = (Autodesk.Revit.DB.Level)doc.GetElement(sId);

                    // Elevation difference below 0.01 in Revit internal units (feet) counts as the
                    // same level. A teacher level counts once, at its first matching student level.
                    if (Math.Abs(teacherLevel.Elevation - studentLevel.Elevation) < 0.01)
                    {
                        matchedCount++;
                        isFind = true;
                        break;
                    }
                }
                // Each unmatched teacher level is recorded in ErrorDic under its own id, in
                // addition to the summary count below.
                if (!isFind)
                    AddErrorInfo(GetElementClass.GetElementEnumString(pInstanceTypeStr.Select(x => int.Parse(x)).ToList()) + "对应标高不存在或错误;", id);
            }
            if (matchedCount < TeacherEleId.Count)
            {
                // Example: 5 teacher levels with 3 matched gives 3/5 of the score and reports 2
                // missing.
                GetScoreValue = GetScoreValue * ((double)matchedCount / (double)TeacherEleId.Count);
                GetError = GetElementClass.GetElementEnumString(pInstanceTypeStr.Select(x => int.Parse(x)).ToList()) + "对应标高不存在或错误;" + (TeacherEleId.Count - matchedCount) + "个,";
            }
            return Tuple.Create<double, string>(GetScoreValue, GetError);
        }
        /// <summary>
        /// 图元判断，标准化后
        /// </summary>
        public static Tuple<double, string> FindElementBySolid(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Document Tdoc, List<int> TeacherEleId,
            double pScoreValue, string ElementName, int ComparisonObjects = 0, string Keywords = "", bool IsType = false)//比较对象，关键词
        {
            // Each teacher id is matched to at most one student element by solid overlap; optional
            // keywords then compare that pair. ItemNumber counts matched teacher elements and
            // KeyWordsCorrectNumber counts keyword passes across all of them.
            double GetScoreValue = pScoreValue;
            string GetError = "";
            int ItemNumber = 0;
            double KeyWordsCorrectNumber = 0;
            // An empty Keywords gives a list holding one empty string, so keys.Count is 1 even
            // though the keyword loop below is skipped.
            List<string> keys = Keywords.Split(',').ToList();
            // Holds each keyword and how many matched teacher elements passed it. GetErrorStr
            // turns this into per-keyword failure counts by subtracting from ItemNumber.
            Dictionary<string, int> DifferenceKeyWords = new Dictionary<string, int>();
            foreach (int teacherid in TeacherEleId)
            {
                Autodesk.Revit.DB.Element teacherelement = Tdoc.GetElement(new Autodesk.Revit.DB.ElementId(teacherid));
                // Candidates come from GetElementClass.GetStudentElement for this teacher id.
                // FindSimilarElement returns the first one, in list order, whose solid overlap
                // exceeds JudgmentCoefficient.
                List<Autodesk.Revit.DB.Element> studentOldelement = GetElementClass.GetStudentElement(doc, Tdoc, teacherid);

                Autodesk.Revit.DB.Element studentElement = FindSimilarElement(doc, Tdoc, teacherelement, studentOldelement);

                if (studentElement != null)
                {
                    ItemNumber++;
                    if (Keywords != "")
                    {
                        // With IsType, the comparison moves to the type elements of both sides.
                        // The reassignment holds only for the rest of this teacher id's iteration.
                        if (IsType)
                        {

                            teacherelement = Tdoc.GetElement(teacherelement.GetTypeId());
                            studentElement = doc.GetElement(studentElement.GetTypeId());
                        }
                        foreach (string keyword in keys)
                        {
                            if (ComparisonElemnet(doc, Tdoc, teacherelement, studentElement, ComparisonObjects, keyword))
                            {
                                KeyWordsCorrectNumber++;
                                if (DifferenceKeyWords.ContainsKey(keyword))
                                {
                                    DifferenceKeyWords[keyword] += 1;
                                }
                                else
                                {
                                    DifferenceKeyWords.Add(keyword, 1);
                                }
                            }
                            else
                            {
                                AddErrorInfo(keyword + "缺失；", teacherid);//如果参数值不等，则定位到以teacherId为Id的图元，当前参数缺失
                                // A keyword that never passes is still listed in the error text.
                                if (!DifferenceKeyWords.ContainsKey(keyword)) DifferenceKeyWords.Add(keyword, 0);
                            }
                        }
                    }
                }
                else
                    AddErrorInfo("缺失；", teacherid);//在指定位置找不到对应图元，如果找不到图元则计录Id号
            }
            // ComparisonObjects 0 scores presence only. Any other value scores by keyword passes,
            // which already require a matched element.
            switch (ComparisonObjects)
            {
                case 0:
                    {
                        if (ItemNumber < TeacherEleId.Count)//未查找到相似元素
                        {
                            GetScoreValue *= (double)ItemNumber / TeacherEleId.Count;
                            GetError = "缺失；" + (TeacherEleId.Count - ItemNumber) + "个,";
                        }
                        break;
                    }
                default:
                    {
                        // KeyWordsCorrectNumber counts keyword passes across all keywords, so it is
                        // measured against teachers × keywords. Example: 2 teacher elements and 3
                        // keywords with 5 passing keeps 5/6 of the score.
                        if (KeyWordsCorrectNumber < TeacherEleId.Count * keys.Count)//未查找到相似元素
                        {
                            GetScoreValue *= (double)KeyWordsCorrectNumber / (TeacherEleId.Count * keys.Count);
                            // The error text starts with the count of unmatched teacher elements,
                            // if any, and then the per-keyword counts joined by "——".
                            if (TeacherEleId.Count - ItemNumber > 0) GetError = "缺失；" + (TeacherEleId.Count - ItemNumber) + "个,";
                            if (DifferenceKeyWords.Count > 0)
                            {
                                if (GetError != "")
                                {
                                    GetError += "——" + GetErrorStr(ItemNumber, DifferenceKeyWords);
                                }
                                else
                                {
                                    GetError = GetErrorStr(ItemNumber, DifferenceKeyWords);
                                }
                            }
                        }
                        break;
                    }
            }
            return Tuple.Create<double, string>(GetScoreValue, GetError);
        }
        /// <summary>
        /// 图元判断，标准化后
        /// </summary>
        public static Tuple<double, string> FindElementByBox(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Document Tdoc, List<int> TeacherEleId,
           double pScoreValue, string ElementName, int ComparisonObjects = 0, string Keywords = "", bool IsType = false)
        {
            // Follows the same scoring as FindElementBySolid, but matches by nearest bounding-box
            // centre. A teacher element with any candidate therefore always counts as found. A
            // single candidate is taken with no distance check.
            double GetScoreValue = pScoreValue;
            string GetError = "";
            int ItemNumber = 0;
            double KeyWordsCorrectNumber = 0;
            List<string> keys = Keywords.Split(',').ToList();
            Dictionary<string, int> DifferenceKeyWords = new Dictionary<string, int>();
            foreach (int teacherid in TeacherEleId)
            {
                Autodesk.Revit.DB.Element teacherelement = Tdoc.GetElement(new Autodesk.Revit.DB.ElementId(teacherid));
                List<Autodesk.Revit.DB.Element> studentOldelement = GetElementClass.GetStudentElement(doc, Tdoc, teacherid);
                Autodesk.Revit.DB.Element studentElement = FindSimilarElementByBoxMidPt(doc, Tdoc, teacherelement, studentOldelement);
                if (studentElement != null)
                {
                    ItemNumber++;
                    if (Keywords != "")
                    {
                        if (IsType)
                        {

                            teacherelement = Tdoc.GetElement(teacherelement.GetTypeId());
                            studentElement = doc.GetElement(studentElement.GetTypeId());
                        }
                        foreach (string keyword in keys)
                        {
                            if (ComparisonElemnet(doc, Tdoc, teacherelement, studentElement, ComparisonObjects, keyword))
                            {
                                KeyWordsCorrectNumber++;
                                if (DifferenceKeyWords.ContainsKey(keyword))
                                {
                                    DifferenceKeyWords[keyword] += 1;
                                }
                                else
                                {
                                    DifferenceKeyWords.Add(keyword, 1);
                                }
                            }
                            else
                            {
                                AddErrorInfo(keyword + "缺失；", teacherid);//如果参数值不等，则定位到以teacherId为Id的图元，当前参数缺失
                                // A keyword that never passes is still listed in the error text.
                                if (!DifferenceKeyWords.ContainsKey(keyword)) DifferenceKeyWords.Add(keyword, 0);
                            }
                        }
                    }
                }
                else
                    AddErrorInfo("缺失；", teacherid);//在指定位置找不到对应图元，如果找不到图元则计录Id号
            }
            switch (ComparisonObjects)
            {
                case 0:
                    {
                        if (ItemNumber < TeacherEleId.Count)
                        {
                            // Example: 3 of 4 teacher elements with candidates gives 3/4 of the
                            // score and reports 1 missing.
                            GetScoreValue *= (double)ItemNumber / (double)TeacherEleId.Count;
                            GetError = "缺失；" + (TeacherEleId.Count - ItemNumber) + "个,";
                        }
                        break;
                    }
                default:
                    {

                        if (KeyWordsCorrectNumber < TeacherEleId.Count * keys.Count)//未查找到相似元素
                        {
                            GetScoreValue *= (double)KeyWordsCorrectNumber / (TeacherEleId.Count * keys.Count);
                            if (TeacherEleId.Count - ItemNumber > 0) GetError = "缺失；" + (TeacherEleId.Count - ItemNumber) + "个,";
                            if (DifferenceKeyWords.Count > 0)
                            {
                                if (GetError != "")
                                {
                                    GetError += "——" + GetErrorStr(ItemNumber, DifferenceKeyWords);
                                }
                                else
                                {
                                    GetError = GetErrorStr(ItemNumber, DifferenceKeyWords);
                                }
                            }
                        }
                        break;
                    }
            }
            return Tuple.Create<double, string>(GetScoreValue, GetError);
        }
        /// <summary>
        /// For each keyword, num minus its pass count is the number of matched elements that failed
        /// it; keywords with zero failures are listed too. Example: num 3 with {A:1, B:3} yields
        /// "2个,A缺失；,0个,B缺失；". The comma separating entries comes before every entry but the first.
        /// </summary>
        public static string GetErrorStr(int num, Dictionary<string, int> pdic)
        {
            string GetError = "";
            foreach (KeyValuePair<string, int> pair in pdic)
            {
                if (GetError != "") GetError += ",";
                GetError = GetError + (num - pair.Value).ToString() + "个," + pair.Key + "缺失；";
            }
            return GetError;
        }
        /// <summary>
        /// 图元判断,轴线
        /// </summary>
        public static Tuple<double, string> CorrectlyAxis(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Document Tdoc, List<string> pInstanceTypeStr,
          double pScoreValue, string ElementName, int ComparisonObjects = 0, string Keywords = "", bool IsType = false)
        {
            double GetScoreValue = pScoreValue;
            string GetError = "";
            // Grids of the given categories are read from both documents. Every id must resolve to
            // a Grid, or the cast throws InvalidCastException.
            List<Autodesk.Revit.DB.ElementId> MasterEleIdLlist = GetElementClass.GetAllElementIdByList(Tdoc, pInstanceTypeStr);
            List<Autodesk.Revit.DB.ElementId> StudentEleIdLlist = GetElementClass.GetAllElementIdByList(doc, pInstanceTypeStr);
            foreach (Autodesk.Revit.DB.ElementId mastId in MasterEleIdLlist)
            {
                Autodesk.Revit.DB.Grid masterGrid = (Autodesk.Revit.DB.Grid)Tdoc.GetElement(mastId);
                Autodesk.Revit.DB.Curve masterGridCurve = masterGrid.Curve;//可能是直线，可能是弧线
                bool isCorrectlyAxi = false;
                foreach (Autodesk.Revit.DB.ElementId stuId in StudentEleIdLlist)
                {
                    Autodesk.Revit.DB.Grid StudentGrid = (Autodesk.Revit.DB.Grid)doc.GetElement(stuId);
                    Autodesk.Revit.DB.Curve StudentGridCurve = StudentGrid.Curve;
                    // Only pairs whose curves are the same runtime class go further, and of those
                    // only straight lines are examined.
                    if (masterGridCurve.GetType().Equals(StudentGridCurve.GetType()))
                    {
                        if (masterGridCurve.GetType().Equals(typeof(Autodesk.Revit.DB.Line)))
                        {
                            Autodesk.Revit.DB.Line masL = (Autodesk.Revit.DB.Line)masterGridCurve;//主要方向
                            Autodesk.Revit.DB.XYZ masDir = masL.Direction.Normalize();
                            // The midpoint is the average of the two end points; the student
                            // midpoint is computed the same way below.
                            Autodesk.Revit.DB.XYZ masPt = (masL.GetEndPoint(0) + masL.GetEndPoint(1)) * 0.5;
                            Autodesk.Revit.DB.Line StuL = (Autodesk.Revit.DB.Line)StudentGridCurve;

                            Autodesk.Revit.DB.XYZ stuDir = StuL.Direction.Normalize();//主要方向
                            Autodesk.Revit.DB.XYZ stuPt = (StuL.GetEndPoint(0) + StuL.GetEndPoint(1)) * 0.5;
                            // Coinciding midpoints give no connecting line; the student grid then
                            // passes the midpoint test.
                            Autodesk.Revit.DB.Line connLine = masPt.IsAlmostEqualTo(stuPt) ? null : Autodesk.Revit.DB.Line.CreateBound(masPt, stuPt);
                            if (masDir.DotProduct(stuDir) < 0.01)
                            {
                                Autodesk.Revit.DB.XYZ connDir = connLine == null ? Autodesk.Revit.DB.XYZ.Zero : connLine.Direction.Normalize();
                                if (masDir.DotProduct(connDir) < 0.01)
                                {
                                    isCorrectlyAxi = true;
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            return Tuple.Create<double, string>(GetScoreValue, GetError);
        }
        /// <summary>
        /// 属性比较
        /// </summary>
        /// <param name="mdoc">学生文件</param>
        /// <param name="Tdoc">老师文件</param>
        /// <param name="Tele">老师图元</param>
        /// <param name="Sele">学生文件对应的图元</param>
        /// <param name="ComparisonObjects">对比对象 1 名称 2 参数 3 族或类型 4 层结构材质 5 实例 6 颜色</param>
        /// <returns></returns>
        public static bool ComparisonElemnet(Autodesk.Revit.DB.Document mdoc, Autodesk.Revit.DB.Document Tdoc, Autodesk.Revit.DB.Element Tele, Autodesk.Revit.DB.Element Sele, int ComparisonObjects, string paramName)
        {
            // Returns true only from the branches that return it explicitly; every break falls
            // through to false. Cases 3 and 5 pass unconditionally, and case 8 depends on
            // IsSimilarGraphics.
            switch (ComparisonObjects)
            {
                case 2://参数
                    {
                        // Each parameter string is read through its own element's document; this
                        // matters for the offset names that look up the element's owner view.
                        string Telestr = GetElemParameterString(Tdoc, Tele, paramName);
                        string Seletestr = GetElemParameterString(mdoc, Sele, paramName);
                        if (Telestr == Seletestr)
                        {
                            return true;
                        }
                        break;
                    }
                case 1://名称
                    {

                        string Seletestr = GetElemParameterString(mdoc, Sele, paramName);
                        break;
                    }
                case 3://族和类型
                    {
                        return true;
                    }
                case 4:  //材质判断
                    {

                        // Material names are compared position by position in layer order. The
                        // student may have extra trailing layers, but order matters. Example:
                        // teacher [A,B] passes student [A,B,C] and fails student [B,A]. A teacher
                        // with no names passes any student.
                        List<string> MasterNames = GetMaterialNameList(Tdoc, Tele);
                        List<string> StudentNames = GetMaterialNameList(mdoc, Sele);
                        if (StudentNames.Count < MasterNames.Count)
                            return false;
                        for (int i = 0; i < MasterNames.Count; i++)
                        {
                            if (StudentNames[i] != MasterNames[i])//分层可能存在没有名称的材质，那就可以直接对比源材质
                                return false;
                        }
                        return true;
                    }
                case 5://实例
                    {
                        return true;
                    }
                case 6:   //颜色判断
                    {
                        // Only finish-layer colours are listed, in layer order. Every teacher
                        // colour must match the student colour at the same index within
                        // ColorJudgmentCoefficient on all three channels.
                        List<Autodesk.Revit.DB.Color> MasterColor = GetMaterialColorList(Tdoc, Tele);
                        List<Autodesk.Revit.DB.Color> StudentColor = GetMaterialColorList(mdoc, Sele);
                        if (StudentColor.Count < MasterColor.Count)
                            return false;
                        for (int i = 0; i < MasterColor.Count; i++)
                        {
                            if (!(Math.Abs(StudentColor[i].Red - MasterColor[i].Red) <= ColorJudgmentCoefficient &&
                               Math.Abs(StudentColor[i].Green - MasterColor[i].Green) <= ColorJudgmentCoefficient &&
                               Math.Abs(StudentColor[i].Blue - MasterColor[i].Blue) <= ColorJudgmentCoefficient))
                                return false;
                        }
                        return true;
                    }
                case 7://立面ID号判断
                    break;
                case 8:
                    {
                        // Compares the two elements' 2D outlines rather than parameters or solids.
                        if (IsSimilarGraphics(mdoc, Tdoc, Tele, Sele))
                        {
                            return true;
                        }
                        break;
                    }
                default: break;
            }
            return false;
        }
        /// <summary>
        /// Only walls, floors and footprint roofs have a compound structure read here. Any other
        /// element yields an empty list, which passes ComparisonElemnet case 4 when it is the
        /// teacher's.
        /// </summary>
        public static List<string> GetMaterialNameList(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Element ele)
        {
            Autodesk.Revit.DB.CompoundStructure structure = null;
            if (ele is Autodesk.Revit.DB.Wall wall)
            {
                structure = wall.WallType.GetCompoundStructure();
            }
            else if (ele is Autodesk.Revit.DB.Floor floor)
            {
                structure = floor.FloorType.GetCompoundStructure();
            }
            else if (ele is Autodesk.Revit.DB.FootPrintRoof roof)
            {
                structure = roof.RoofType.GetCompoundStructure();
            }
            else
            {
                return new List<string>();
            }

            // structure is null when the type has no compound structure (a curtain wall); the
            // layers are then null and no name is listed; the same holds in GetMaterialColorList.
            List<Autodesk.Revit.DB.CompoundStructureLayer> layers = structure?.GetLayers().ToList();
            return LayerListToStringList(doc, ele, layers);
        }
        /// <summary>
        /// Layers whose material id does not resolve to a Material are skipped, so the list can be
        /// shorter than the layer list. Later names then shift to lower indices for the positional
        /// comparison.
        /// </summary>
        public static List<string> LayerListToStringList(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Element ele, List<Autodesk.Revit.DB.CompoundStructureLayer> layers)
        {
            List<string> names = new List<string>();
            if (layers == null || layers.Count == 0)
                return names;
            foreach (var layer in layers)
            {
                Autodesk.Revit.DB.Material mat = doc.GetElement(layer.MaterialId) as Autodesk.Revit.DB.Material;
                if (mat != null)
                    names.Add(mat.Name);
            }
            return names;
        }
        /// <summary>
        /// Only layers assigned Finish1 or Finish2 contribute, so structural and other layers never
        /// affect the colour check.
        /// </summary>
        public static List<Autodesk.Revit.DB.Color> LayerListToColorList(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Element ele, List<Autodesk.Revit.DB.CompoundStructureLayer> layers)
        {
            List<Autodesk.Revit.DB.Color> color = new List<Autodesk.Revit.DB.Color>();
            if (layers == null || layers.Count == 0)
                return color;
            foreach (var layer in layers)
            {
                if (layer.Function == Autodesk.Revit.DB.MaterialFunctionAssignment.Finish1 || layer.Function == Autodesk.Revit.DB.MaterialFunctionAssignment.Finish2)
                {
                    Autodesk.Revit.DB.Material mat = doc.GetElement(layer.MaterialId) as Autodesk.Revit.DB.Material;
                    if (mat != null)
                        color.Add(mat.Color);
                }
            }
            return color;
        }
        /// <summary>
        /// Uses the same element-kind dispatch as GetMaterialNameList; unsupported elements give an
        /// empty colour list.
        /// </summary>
        public static List<Autodesk.Revit.DB.Color> GetMaterialColorList(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Element ele)
        {
            Autodesk.Revit.DB.CompoundStructure structure = null;
            if (ele is Autodesk.Revit.DB.Wall wall)
            {
                structure = wall.WallType.GetCompoundStructure();
            }
            else if (ele is Autodesk.Revit.DB.Floor floor)
            {
                structure = floor.FloorType.GetCompoundStructure();
            }
            else if (ele is Autodesk.Revit.DB.FootPrintRoof roof)
            {
                structure = roof.RoofType.GetCompoundStructure();
            }
            else
            {
                return new List<Autodesk.Revit.DB.Color>();
            }
            List<Autodesk.Revit.DB.CompoundStructureLayer> layers = structure?.GetLayers().ToList();

            return LayerListToColorList(doc, ele, layers);
        }
        public static bool IsSimilarGraphics(Autodesk.Revit.DB.Document mdoc, Autodesk.Revit.DB.Document Tdoc, Autodesk.Revit.DB.Element Tele, Autodesk.Revit.DB.Element Sele)
        {
            GraphicsBlock StudentGraphicsBlock = null;
            // Both outlines are built with the shared ScoreCalculate.mapp. A null block on either
            // side means no outline could be built, and the method returns false.
            Graphics2D.GetBoardGraphy(mdoc, ScoreCalculate.mapp, Sele, ref StudentGraphicsBlock);
            GraphicsBlock teGraphicsBlock = null;
            Graphics2D.GetBoardGraphy(Tdoc, ScoreCalculate.mapp, Tele, ref teGraphicsBlock);
            if (StudentGraphicsBlock != null && teGraphicsBlock != null)
            {
                GraphicsBlock teOutGraphyBlock = null;
                // The teacher outline is turned into two derived blocks using the same value 50,
                // one with the flag false and one with true. The student block must then pass
                // IsOverGraphy against each, with the argument order reversed between the two
                // calls.
                LayerObjectClass.GetExtenGraphy(null, teGraphicsBlock, 50, ref teOutGraphyBlock, false);//直线外图形
                GraphicsBlock teInsideGraphyBlock = null;
                LayerObjectClass.GetExtenGraphy(null, teGraphicsBlock, 50, ref teInsideGraphyBlock, true);//直线内图形
                if (teOutGraphyBlock != null && teInsideGraphyBlock != null)
                {
                    if (OverlayClass.IsOverGraphy(teOutGraphyBlock, StudentGraphicsBlock) &&//学生图元在教师标准图元的外围
                        OverlayClass.IsOverGraphy(StudentGraphicsBlock, teInsideGraphyBlock))//学生图元在教师标准图元的内部
                    {
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// 获取参数值
        /// </summary>
        /// <param name="mdoc">文档对象</param>
        /// <param name="elem">原素</param>
        /// <param name="paramName">参数名</param>
        /// <returns></returns>
        public static string GetElemParameterString(Autodesk.Revit.DB.Document mdoc, Autodesk.Revit.DB.Element elem, string paramName)
        {
            // These guards run before any lookup. A keyword list with an empty entry, such as
            // "a,,b", reaches here in ComparisonElemnet case 2 and throws ArgumentException.
            if (elem == null)
                throw new ArgumentNullException(nameof(elem));

            if (string.IsNullOrWhiteSpace(paramName))
                throw new ArgumentException($"{nameof(paramName)} cannot be null nor empty", nameof(paramName));

            if (!elem.IsValidObject)
                throw new ArgumentException($"{nameof(elem)} is a deleted reference", nameof(elem));

            return LookupParamenter(mdoc, elem, paramName);
        }
        /// <summary>
        /// 参数查询助手
        /// </summary>
        /// <param name="mdoc"></param>
        /// <param name="ele"></param>
        /// <param name="paramName"></param>
        /// <returns></returns>
        public static string LookupParamenter(Autodesk.Revit.DB.Document mdoc, Autodesk.Revit.DB.Element ele, string paramName)
        {
            // Three names are handled specially and every other name is read as a parameter. The
            // offsets take the bounding box in the element's owner view; when that id resolves to
            // no View, the cast gives null and get_BoundingBox returns the model extents. The Z
            // value in feet is converted to millimetres and rounded. Example: Min.Z 0.5 ft gives
            // 152.4, then "152".
            switch (paramName)
            {
                case "元素名称":
                    {
                        return ele.Name;
                    }
                case "底部偏移":
                    {
                        return Math.Round(ele.get_BoundingBox(mdoc.GetElement(ele.OwnerViewId) as Autodesk.Revit.DB.View).Min.Z * 304.8).ToString();
                    }
                case "顶部偏移":
                    {
                        return Math.Round(ele.get_BoundingBox(mdoc.GetElement(ele.OwnerViewId) as Autodesk.Revit.DB.View).Max.Z * 304.8).ToString();
                    }
                default:
                    {
                        // A missing parameter gives "", so two elements that both lack it compare
                        // equal. When the formatted value is an empty string, the raw string value
                        // is used instead.
                        Autodesk.Revit.DB.Parameter pa = ele.LookupParameter(paramName);
                        if (pa == null)
                        {
                            return "";
                        }
                        string str = pa.AsValueString();
                        if (str == "") str = pa.AsString();
                        return str;
                    }
            }
        }
        /// <summary>
        /// 获取项目参数信息
        /// </summary>
        /// <param name="ElementName"></param>
        /// <param name="projectInfo"></param>
        /// <returns></returns>
        public static string GetProjectString(string ElementName, Autodesk.Revit.DB.ProjectInfo projectInfo)
        {
            // Names not listed return "", which lets GetTProjectString fall back to the literal
            // keyword.
            string Result = "";
            switch (ElementName)
            {
                case "项目发布日期":
                    {
                        Autodesk.Revit.DB.Parameter pa = projectInfo.get_Parameter(Autodesk.Revit.DB.BuiltInParameter.PROJECT_ISSUE_DATE);
                        Result = pa.AsValueString();
                    }
                    break;
                case "项目名称":
                    {
                        Result = projectInfo.Name;
                    }
                    break;
                case "项目编号":
                    {
                        Result = projectInfo.Number;
                    }
                    break;
                case "审核者":
                    {
                        Result = projectInfo.Author;
                    }
                    break;
                case "项目地址":
                    {
                        Result = projectInfo.Address;
                    }
                    break;
                case "客户名称":
                    {
                        Result = projectInfo.ClientName;
                    }
                    break;
                default: break;
            }
            return Result;
        }
        /// <summary>
        /// 获取项目参数信息
        /// </summary>
        /// <param name="pAnswerKeywords"></param>
        /// <param name="projectInfo"></param>
        /// <returns></returns>
        public static string GetTProjectString(string pAnswerKeywords, Autodesk.Revit.DB.ProjectInfo projectInfo)
        {
            // If the substituted keywords name a project field, the teacher's value for it is
            // expected; otherwise the keywords are the expected text.
            string AnswerKey = ChangeKeyWords(pAnswerKeywords);
            string GetString = GetProjectString(AnswerKey, projectInfo);
            if (GetString == "")
            {
                GetString = AnswerKey;
            }
            return GetString;
        }
        /// <summary>
        /// 转换化关键字
        /// </summary>
        /// <param name="pAnswerKeywords"></param>
        /// <returns></returns>
        public static string ChangeKeyWords(string pAnswerKeywords)
        {
            // Each placeholder present is replaced, at every occurrence, with the matching value
            // from EduApp.ProjectDb's user or exam info. The result is then trimmed, so
            // surrounding spaces in the answer never matter.
            string AnswerKey = pAnswerKeywords;
            if (AnswerKey.Contains("<%学号%>"))
            {
                AnswerKey = AnswerKey.Replace("<%学号%>", EduAPI.EduModule.EduApp.ProjectDb.UserInfo.Id);
            }
            if (AnswerKey.Contains("<%姓名%>"))
            {
                AnswerKey = AnswerKey.Replace("<%姓名%>", EduAPI.EduModule.EduApp.ProjectDb.UserInfo.Name);
            }
            if (AnswerKey.Contains("<%身份证%>"))
            {
                AnswerKey = AnswerKey.Replace("<%身份证%>", EduAPI.EduModule.EduApp.ProjectDb.UserInfo.IDNumber);
            }
            if (AnswerKey.Contains("<%考试开始时间%>"))
            {
                AnswerKey = AnswerKey.Replace("<%考试开始时间%>", EduAPI.EduModule.EduApp.ProjectDb.ExamInfo.StartTimer);
            }
            if (AnswerKey.Contains("<%年级%>"))
            {
                AnswerKey = AnswerKey.Replace("<%年级%>", EduAPI.EduModule.EduApp.ProjectDb.UserInfo.Grade);
            }
            return AnswerKey.Trim();
        }
        /// <summary>
        /// 查找相似的图元
        /// </summary>
        /// <param name="mdoc"></param>
        /// <param name="Tdoc"></param>
        /// <param name="Tele"></param>
        /// <param name="candidates"></param>
        /// <returns></returns>
        public static Autodesk.Revit.DB.Element FindSimilarElement(Autodesk.Revit.DB.Document mdoc, Autodesk.Revit.DB.Document Tdoc, Autodesk.Revit.DB.Element Tele, List<Autodesk.Revit.DB.Element> candidates)
        {
            // Takes the first candidate that passes IsSameElement, not the one with the largest
            // overlap, so candidate order decides between several passing elements.
            if (candidates == null || !candidates.Any()) return null;
            return candidates.FirstOrDefault(elm => IsSameElement(mdoc, Tdoc, Tele, elm));
        }
        public static Autodesk.Revit.DB.Element FindSimilarElementByBoxMidPt(Autodesk.Revit.DB.Document mdoc, Autodesk.Revit.DB.Document Tdoc, Autodesk.Revit.DB.Element Tele, List<Autodesk.Revit.DB.Element> candidates)
        {
            if (candidates == null || !candidates.Any()) return null;
            else if (candidates.Count == 1)
            {
                return candidates.First();
            }
            else
            {
                // Candidates are ranked by distance from the teacher box centre to each
                // candidate's box centre, with each box taken in its owner view as in
                // LookupParamenter. OrderBy is stable, so equal distances keep list order.
                return candidates.OrderBy(x => GetBoxCenter(Tele.get_BoundingBox(Tdoc.GetElement(Tele.OwnerViewId) as Autodesk.Revit.DB.View)).DistanceTo(GetBoxCenter(x.get_BoundingBox((mdoc.GetElement(x.OwnerViewId) as Autodesk.Revit.DB.View))))).First();
            }
        }
        /// <summary>
        /// The centre is the midpoint of Min and Max on each axis. Example: Min (0,0,0) and Max
        /// (2,4,6) give (1,2,3).
        /// </summary>
        public static Autodesk.Revit.DB.XYZ GetBoxCenter(Autodesk.Revit.DB.BoundingBoxXYZ box)
        {
            return new Autodesk.Revit.DB.XYZ(
                        (box.Min.X + box.Max.X) / 2.0,
                        (box.Min.Y + box.Max.Y) / 2.0,
                        (box.Min.Z + box.Max.Z) / 2.0
                    );
        }
        /// <summary>
        /// 比较指定元素是否相同
        /// </summary>
        /// <param name="mdoc"></param>
        /// <param name="Tdoc"></param>
        /// <param name="Tele"></param>
        /// <param name="Sele"></param>
        /// <returns></returns>
        public static bool IsSameElement(Autodesk.Revit.DB.Document mdoc, Autodesk.Revit.DB.Document Tdoc, Autodesk.Revit.DB.Element Tele, Autodesk.Revit.DB.Element Sele)
        {
            //因为通过算法把图元对齐之后，并未计算他们是否匹配
            List<Autodesk.Revit.DB.Solid> StudentSolid = GetElementClass.GetSolidFromInstance(mdoc, Sele).OrderByDescending(x => x.Volume).ToList();
            // Both lists are sorted by descending volume, and only the largest solid on each side
            // is compared below. An element with no solid on either side cannot match.
            List<Autodesk.Revit.DB.Solid> TeacherSolid = GetElementClass.GetSolidFromInstance(Tdoc, Tele).OrderByDescending(x => x.Volume).ToList();
            if (TeacherSolid.Count == 0 || StudentSolid.Count == 0)
                return false;// 如果学生或老师的图元无几何体，则无法比较
            try
            {
                // The overlap ratio is the intersection volume divided by the teacher solid's
                // volume, and it must strictly exceed JudgmentCoefficient. Example: teacher volume
                // 10 with intersection 9.5 gives 0.95 and matches, while exactly 9.0 does not. A
                // larger student solid is not penalised by this ratio. A failed boolean operation
                // throws InvalidOperationException, which is caught and treated as no match.
                using (Autodesk.Revit.DB.Solid intersection = Autodesk.Revit.DB.BooleanOperationsUtils.ExecuteBooleanOperation(TeacherSolid.FirstOrDefault(), StudentSolid.FirstOrDefault(), Autodesk.Revit.DB.BooleanOperationsType.Intersect))
                {
                    double res = intersection.Volume / TeacherSolid.FirstOrDefault().Volume;//体积相似化
                    if (res > AlgorithmClass.JudgmentCoefficient)//图元几何建模90%相似则认为匹配
                    {
                        return true;
                    }
                }
            }
            catch (Autodesk.Revit.Exceptions.InvalidOperationException)
            {
                return false;
            }
            return false;
        }

        #endregion

    }

}
