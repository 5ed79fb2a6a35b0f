/*
 * Grades a student's Revit model against each teacher topic by linking the teacher's model into
 * the open document and scoring every question item. For each topic, ScoreCalculateFunc exports
 * the topic's model to a temporary file. LoadLink links that file and publishes the linked
 * document in the static Tdoc. AlgorithmSelect then sends each item, by its stored algorithm code,
 * to a scoring routine in AlgorithmClass, and DelDoc removes the link before the next topic.
 * CalculateOriginAndMove and MoveAllEle use grid intersections to compute and apply a horizontal
 * offset that aligns the student model with the teacher's.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Structure;
using EduAPI.Core;
using EduAPI.DB;
using static EduAPI.EduModule;
using RevitLib;
using Element = Autodesk.Revit.DB.Element;


namespace EduRevitAPI
{
    public partial class ScoreCalculate
    {
        /// <summary>
        /// These fields are static, so the most recently constructed instance decides which
        /// documents every method works on, including the static AlgorithmSelect.
        /// </summary>
        public static Document mdoc;
        /// <summary>
        /// Holds the linked teacher document for the current topic. LoadLink sets it, and it is
        /// null after a failed link; AlgorithmSelect and CalculateOriginAndMove read it.
        /// </summary>
        public static Document Tdoc;
        /// <summary>
        /// LoadLink sets the link instance and link type, and DelDoc deletes them; because LoadLink
        /// nulls both first, a failed link leaves DelDoc nothing to delete.
        /// </summary>
        public RevitLinkInstance InstanceElement;
        public ElementId linkType;
        public static Autodesk.Revit.ApplicationServices.Application mapp;

        /// <summary>
        /// Overwrites the shared static fields, so any earlier instance now also uses this document
        /// and application.
        /// </summary>
        public ScoreCalculate(Document pmdoc, Autodesk.Revit.ApplicationServices.Application pmapp)
        {
            mdoc = pmdoc;
            mapp = pmapp;
        }

        public List<AnswerItem> ScoreCalculateFunc()
        {
            List<AnswerItem> CalResultCollection = new List<AnswerItem>();
            // Each topic runs the full cycle of export, link, view, score, unlink and file delete,
            // and every topic reuses the same temporary path.
            foreach (var tt in EduApp.HeaderInfo.ToptipPropertyGroup.TopicDetails)
            {
                var dt = EduApp.GetDbTopic(tt.Id);
                var LoadFile = SystemPath + @"\EduTemp.rvt";
                dt.ExportFile(@"All", LoadFile);
                LoadLink(LoadFile);
                // The view is created in the student document and stored in AlgorithmClass.V3D for
                // the scoring routines; a new view is made for each topic.
                AlgorithmClass.V3D = RevitClass.Create3DView(mdoc, "Test_视图_Remember To Delete_20230105");
                foreach (var tti in dt.XmlDb.TopicInfos.TopicDetails)
                {
                    foreach (var toi in tti.TopicDetails)
                    {
                        // AlgorithmSelect reads the static mdoc and Tdoc, so it must run after
                        // LoadLink for this topic.
                        AnswerItem answerItem = AlgorithmSelect(toi.CorrespondingAlgorithm, toi.InstanceTypeStr, toi.ElementId,
                            toi.AnswerKeywords, toi.ScoreValue, toi.ElementName);
                        answerItem.TopicId = tt.Id;
                        // For example, a group QuestionNumber of 3 and an item QuestionNumber of 2
                        // give "3以上答案【第2".
                        answerItem.TopicItemId = $"{tti.QuestionNumber}以上答案【第{toi.QuestionNumber}";
                        answerItem.TopicItemName = toi.ElementName;
                        CalResultCollection.Add(answerItem);
                    }
                }

                // The link is removed first, and only then is the temporary file it was loaded
                // from deleted.
                DelDoc();
                SafeDeleteFile(LoadFile);
            }

            return CalResultCollection;
        }

        //先moveAll
        public void MoveAllEle()
        {
            // Takes every non-type element that is not owned by a view, which leaves view-specific
            // annotation out of the move.
            FilteredElementCollector collector = new FilteredElementCollector(mdoc);
            collector.WhereElementIsNotElementType().WhereElementIsViewIndependent();
            using (Transaction trans = new Transaction(mdoc, "移动"))
            {
                trans.Start();
                // MovePt must already be set by CalculateOriginAndMove. If MoveElements throws,
                // disposing the uncommitted transaction rolls the move back.
                ElementTransformUtils.MoveElements(mdoc, collector.ToElementIds(), AlgorithmClass.MovePt);
                trans.Commit();
            }
        }

        //计算并赋值AlgorithmClass中的偏移量
        public bool CalculateOriginAndMove()
        {
            // Tdoc must be non-null here, which means a successful LoadLink came first.
            List<ElementId> TelementIds =
                GetElementClass.GetAllElementIdByEnum(Tdoc, "20"); //老师（20：轴网）
            List<XYZ> teacherIntersections = GetIntersections(Tdoc, TelementIds);
            List<ElementId> MelementIds =
                GetElementClass.GetAllElementIdByEnum(mdoc, "20"); //学生
            List<XYZ> studentIntersections = GetIntersections(mdoc, MelementIds);
            // Returns false, leaving MovePt unchanged, when either model has no grid intersection.
            if (teacherIntersections.Count > 0 && studentIntersections.Count > 0)
            {
                // For example, a teacher point (0,0,3) and a student point (5,2,0) give an offset
                // of (-5,-2,3), and the next line flattens it to (-5,-2,0).
                var offset = teacherIntersections.First() - studentIntersections.First();
                offset = new XYZ(offset.X, offset.Y, 0);
                AlgorithmClass.MovePt = offset;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Every id must be a Grid, because the cast below throws on any other element.
        /// </summary>
        public static List<XYZ> GetIntersections(Document doc, List<ElementId> gridIds)
        {
            List<Curve> xGridCurves = new List<Curve>();
            List<Curve> yGridCurves = new List<Curve>();

            foreach (var sElementId in gridIds)
            {
                Grid sGrid = (Grid)doc.GetElement(sElementId);
                //提取轴线方向
                XYZ direction = (sGrid.Curve.GetEndPoint(1) - sGrid.Curve.GetEndPoint(0)).Normalize();

                //分类垂直和水平轴线
                if (Math.Abs(direction.DotProduct(XYZ.BasisY)) < 0.000001)
                {
                    // A grid perpendicular to the Y axis lands here; for instance, (0,0,0) to
                    // (10,0,0) gives a direction of (1,0,0) and a dot product of 0. The 0.000001
                    // tolerance absorbs rounding.
                    yGridCurves.Add(sGrid.Curve);
                }
                else
                {
                    // Vertical, diagonal and every other grid lands here, so each grid is tested
                    // against every grid of the other list.
                    xGridCurves.Add(sGrid.Curve);
                }
            }

            //存储交点
            List<XYZ> intersections = new List<XYZ>();

            foreach (var xCurve in xGridCurves)
            {
                foreach (var yCurve in yGridCurves)
                {
                    // A point is kept only when the curves overlap at exactly one point; disjoint
                    // or coincident pairs add nothing.
                    SetComparisonResult setComparisonResult = xCurve.Intersect(yCurve, out IntersectionResultArray arr);
                    if (setComparisonResult == SetComparisonResult.Overlap)
                    {
                        if (arr != null && arr.Size == 1)
                        {
                            XYZ p0 = arr.get_Item(0).XYZPoint;
                            intersections.Add(p0);
                        }
                    }
                }
            }

            //返回交点列表
            intersections = intersections.OrderBy(n => n.X).OrderBy(n => n.Y).ToList();
            // LINQ OrderBy is stable, so the second sort orders by Y and keeps X order among equal
            // Y values. Points (5,0), (0,0) and (0,3) come out as (0,0), (5,0), (0,3), and First()
            // in CalculateOriginAndMove is then the lowest-Y, lowest-X point.
            return intersections;
        }

        public void LoadLink(string path)
        {
            Autodesk.Revit.DB.ModelPath myModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(path);
            // Passing true asks Revit to store the link path as relative.
            RevitLinkOptions roptions = new RevitLinkOptions(true);
            // These fields are reset before linking so a failure cannot leave the previous topic's
            // link or document in place.
            Tdoc = null;
            InstanceElement = null;
            linkType = null;
            using (Transaction trans = new Transaction(mdoc))
            {
                try
                {
                    trans.Start("Load Revit Link");
                    linkType = RevitVersionClass.RevitLinkTypeCreate(mdoc, myModelPath, roptions);
                    InstanceElement = RevitLinkInstance.Create(mdoc, linkType);
                    trans.Commit();
                    // The linked document is read only after the commit. If linking fails, the
                    // transaction is rolled back, the exception is swallowed and Tdoc stays null,
                    // so no question is graded against an earlier topic's model.
                    Tdoc = InstanceElement.GetLinkDocument();
                }
                catch
                {
                    // Rollback happens only while the transaction is still open. If
                    // GetLinkDocument throws after the commit, the link stays in place, and DelDoc
                    // removes it through InstanceElement.
                    if (trans.HasStarted() && !trans.HasEnded())
                    {
                        trans.RollBack();
                    }
                }
            }
        }

        /// <summary>
        /// Returns one AnswerItem per question item, with the earned score, any error text and the
        /// error dictionary gathered during scoring.
        /// </summary>
        public static AnswerItem AlgorithmSelect(int pAlgorithmType, List<string> pInstanceTypeStr,
            List<int> TeacherEleId, string pAnswerKeywords, double pScoreValue, string ElementName)
        {
            // A fresh dictionary stops errors from the previous item leaking into this item's
            // result.
            AlgorithmClass.ErrorDic = new Dictionary<string, List<int>>();
            // The score starts at the full value, so any code without a case below, 轴网位置比较
            // included, earns full marks with an empty error.
            double ScoreGet = pScoreValue;
            string error = "";
            
            // 不需要考试 2023-04-16，楼梯问题、房间相关问题、明细表问题（完全包含明细表条件、指定包含明细表条件和颜色条件）、尺寸标注
            switch (pAlgorithmType)
            {
                case (int)AlgorithmType.构件数量比较:
                    (ScoreGet, error) = AlgorithmClass.QuantityComparison(mdoc, pInstanceTypeStr, TeacherEleId, pScoreValue);
                    break;
                // Items of type 名称匹配_包含关键字 are scored by NameComparison_ExactMatch.
                case (int)AlgorithmType.名称匹配_包含关键字:
                    (ScoreGet, error) = AlgorithmClass.NameComparison_ExactMatch(mdoc, pInstanceTypeStr, pAnswerKeywords, pScoreValue);
                    break;
                case (int)AlgorithmType.项目信息比较_完全匹配:
                    (ScoreGet, error) = AlgorithmClass.ProjectInfo_ExactMatch(mdoc, Tdoc, ElementName, pAnswerKeywords, pScoreValue);
                    break;
                // The three 实例是否存在 cases differ only in whether pAnswerKeywords is passed as the
                // fifth argument, the sixth, or neither.
                case (int)AlgorithmType.实例是否存在:
                    (ScoreGet, error) = AlgorithmClass.ElementExists(mdoc, pInstanceTypeStr, pScoreValue, ElementName, "", "");
                    break;
                case (int)AlgorithmType.实例是否存在_名称包含关键字:
                    (ScoreGet, error) = AlgorithmClass.ElementExists(mdoc, pInstanceTypeStr, pScoreValue, ElementName, pAnswerKeywords, "");
                    break;
                case (int)AlgorithmType.实例是否存在_名称完全匹配:
                    (ScoreGet, error) = AlgorithmClass.ElementExists(mdoc, pInstanceTypeStr, pScoreValue, ElementName, "", pAnswerKeywords);
                    break;
                case (int)AlgorithmType.标高对比:
                    (ScoreGet, error) = AlgorithmClass.LevelComparison(mdoc, Tdoc, pInstanceTypeStr, TeacherEleId, pScoreValue);
                    break;
                // The three-dimensional-solid and rectangular-box cases come in pairs with
                // identical arguments. The SpecificComparisonObjects value picks the extra check,
                // and pAnswerKeywords is passed only when that value is not 无.
                case (int)AlgorithmType.通过三维体碰撞比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementBySolid(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.无, "", false);
                    break;
                case (int)AlgorithmType.通过矩形外包框比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementByBox(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.无, "", false);
                    break;
                case (int)AlgorithmType.构件属性_与教师一致_通过三维体碰撞比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementBySolid(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.构件属性_与教师一致, pAnswerKeywords, false);
                    break;
                case (int)AlgorithmType.构件属性_与教师一致_通过矩形外包框比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementByBox(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.构件属性_与教师一致, pAnswerKeywords, false);
                    break;
                case (int)AlgorithmType.构件材质名称_与教师一致_通过三维体碰撞比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementBySolid(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.构件材质名称_与教师一致, pAnswerKeywords, false);
                    break;
                case (int)AlgorithmType.构件材质名称_与教师一致_通过矩形外包框比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementByBox(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.构件材质名称_与教师一致, pAnswerKeywords, false);
                    break;
                case (int)AlgorithmType.构件材质颜色_与教师一致_通过三维体碰撞比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementBySolid(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.构件材质颜色_与教师一致, pAnswerKeywords, false);
                    break;
                case (int)AlgorithmType.构件材质颜色_与教师一致_通过矩形外包框比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementByBox(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.构件材质颜色_与教师一致, pAnswerKeywords, false);
                    break;
                // The 类型属性 cases reuse 构件属性_与教师一致 and differ from the 构件属性 cases only by passing
                // true as the last argument.
                case (int)AlgorithmType.构件类型属性匹配_与教师一致_通过三维体碰撞比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementBySolid(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.构件属性_与教师一致, pAnswerKeywords, true);
                    break;
                case (int)AlgorithmType.构件类型属性匹配_与教师一致_通过矩形外包框比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementByBox(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.构件属性_与教师一致, pAnswerKeywords, true);
                    break;
                case (int)AlgorithmType.构件平面轮廓比较_通过三维体碰撞比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementBySolid(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.构件平面轮廓, pAnswerKeywords, false);
                    break;
                case (int)AlgorithmType.构件平面轮廓比较_通过矩形外包框比较位置:
                    (ScoreGet, error) = AlgorithmClass.FindElementByBox(mdoc, Tdoc, TeacherEleId, pScoreValue, ElementName, (int)SpecificComparisonObjects.构件平面轮廓, pAnswerKeywords, false);
                    break;
                case (int)AlgorithmType.轴网位置比较:
                    break;
            }
            // The first three constructor arguments are left blank here; ScoreCalculateFunc fills
            // in the topic ids and name afterwards.
            AnswerItem tempResult = new AnswerItem(0, "", "", pScoreValue, ScoreGet, error);
            tempResult.AddErrorDic(AlgorithmClass.ErrorDic);
            return tempResult;
        }

        public void DelDoc()
        {
            using (Transaction trans = new Transaction(mdoc))
            {
                try
                {
                    trans.Start("删除链接");
                    // Each deletion first checks that the element still exists, so a missing or
                    // already removed link is skipped rather than failing the transaction.
                    if (InstanceElement != null && mdoc.GetElement(InstanceElement.Id) != null)
                    {
                        mdoc.Delete(InstanceElement.Id);
                    }

                    if (linkType != null && mdoc.GetElement(linkType) != null)
                    {
                        mdoc.Delete(linkType);
                    }

                    mdoc.Regenerate();
                    if (!trans.HasEnded()) trans.Commit();
                }
                catch (Exception ex)
                {
                    // On failure the deletion is rolled back, the link remains in the student
                    // document, and the user is shown the exception message.
                    if (trans.HasStarted() && !trans.HasEnded()) trans.RollBack();
                    MessageBox.Show("删除链接失败", "错误：" + ex.Message);
                }
            }
        }
        
        /// <summary>
        /// The members take the implicit values 0 to 8 and reach the scoring routines as ints, so
        /// reordering them changes which check each value selects.
        /// </summary>
        public enum SpecificComparisonObjects
        {
            无,
            构件属性_等于正则表达式,
            构件属性_与教师一致,
            构件材质名称_等于正则表达式,
            构件材质名称_与教师一致,
            构件材质名称_包含关键字,
            构件材质颜色_与教师一致,
            构件材质颜色_包含关键字,
            构件平面轮廓
        }

        /// <summary>
        /// The explicit numbers are the codes stored in CorrespondingAlgorithm, so changing a
        /// number remaps saved questions. The codes are not sequential, and codes with no case in
        /// AlgorithmSelect keep the full score.
        /// </summary>
        enum AlgorithmType
        {
            名称匹配_通过正则匹配 = 00, // 分值、实例类型、答案关键词（正则匹配）
            名称匹配_包含关键字 = 01, // 分值、实例类型、答案关键词（包含关键词即得分）
            项目信息比较_通过正则匹配 = 02, // 分值、项目信息枚举、答案关键词（正则匹配）
            项目信息比较_完全匹配 = 03, // 分值、项目信息枚举、答案关键词（完全匹配）
            标高对比 = 04, // 分值、实例类型、构件Id
            构件数量比较 = 05, // 分值、实例类型、构件Id
            平面位置比较 = 07, // 分值、实例类型、构件Id
            通过三维体碰撞比较位置 = 08, // 分值、实例类型、构件Id
            通过矩形外包框比较位置 = 09, // 分值、实例类型、构件Id
            实例是否存在_名称完全匹配 = 19,
            实例是否存在_名称包含关键字 = 30,
            轴网位置比较 = 18, // 分值、实例类型、构件Id
            实例是否存在 = 31, // 分值、实例类型
            构件属性_等于正则表达式_通过三维体碰撞比较位置 = 10, // 分值、实例类型、构件Id、构件属性名称、答案关键词
            构件属性_与教师一致_通过三维体碰撞比较位置 = 11, // 分值、实例类型、构件Id、构件属性名称
            构件材质名称_与教师一致_通过三维体碰撞比较位置 = 12, // 分值、实例类型、构件Id
            构件材质名称_包含关键字_通过三维体碰撞比较位置 = 17, // 分值、实例类型、构件Id、答案关键词
            构件材质颜色_包含关键字_通过三维体碰撞比较位置 = 32,
            构件材质颜色_与教师一致_通过三维体碰撞比较位置 = 13, // 分值、实例类型、构件Id
            构件类型属性匹配_通过正则匹配_通过三维体碰撞比较位置 = 14, // 分值、实例类型、构件Id、构件属性名称、答案关键词
            构件类型属性匹配_与教师一致_通过三维体碰撞比较位置 = 15, // 分值、实例类型、构件Id、构件属性名称
            构件平面轮廓比较_通过三维体碰撞比较位置 = 16, // 分值、实例类型、构件Id
            构件属性_等于正则表达式_通过矩形外包框比较位置 = 20, // 分值、实例类型、构件Id、构件属性名称、答案关键词
            构件属性_与教师一致_通过矩形外包框比较位置 = 21, // 分值、实例类型、构件Id、构件属性名称
            构件材质名称_与教师一致_通过矩形外包框比较位置 = 22, // 分值、实例类型、构件Id
            构件材质名称_包含关键字_通过矩形外包框比较位置 = 27, // 分值、实例类型、构件Id、答案关键词
            构件材质颜色_包含关键字_通过矩形外包框比较位置 = 42, 
            构件材质颜色_与教师一致_通过矩形外包框比较位置 = 23, // 分值、实例类型、构件Id
            构件类型属性匹配_通过正则匹配_通过矩形外包框比较位置 = 24, // 分值、实例类型、构件Id、构件属性名称、答案关键词
            构件类型属性匹配_与教师一致_通过矩形外包框比较位置 = 25, // 分值、实例类型、构件Id、构件属性名称
            构件平面轮廓比较_通过矩形外包框比较位置 = 26, // 分值、实例类型、构件Id
            楼梯休息平台标高 = 101, // 分值、实例类型、构件Id
            楼梯方向 = 102, // 分值、实例类型、构件Id
            明细表字段 = 103, // 分值、字段名称
            明细表包含指定字段_完全匹配 = 104, // 分值、字段名称、字段内容
            房间颜色 = 106, // 分值、实例类型、构件Id、字段名称、字段内容
            尺寸标注是否存在 = 107, // 分值、实例类型、构件Id、关键词
        }
    }
}
