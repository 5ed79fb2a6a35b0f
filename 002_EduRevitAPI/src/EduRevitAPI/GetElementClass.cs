/*
 * Turns numeric element-kind codes into Revit element id lists and geometry. An int code, or a
 * comma-separated string or list of codes, is cast to the private ElementType enum, and
 * GetElementIdListByEnum runs one or more FilteredElementCollector queries for it. The string and
 * list callers join those results in token order, and can then collapse them to distinct type ids
 * or narrow them by name keywords. The enum names can also be read back as text. Separate helpers
 * gather dimensions per view, find same-category elements in another document by bounding-box
 * overlap, and pull solids from an element's geometry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Autodesk.Revit.DB;
using Element = Autodesk.Revit.DB.Element;
using Wall = Autodesk.Revit.DB.Wall;
using Floor = Autodesk.Revit.DB.Floor;
using FootPrintRoof = Autodesk.Revit.DB.FootPrintRoof;
using Application = Autodesk.Revit.ApplicationServices.Application;
using View = Autodesk.Revit.DB.View;
using Stairs = Autodesk.Revit.DB.Architecture.Stairs;

namespace EduRevitAPI
{
    public class GetElementClass
    {
        /// <summary>
        /// The numeric values are what callers pass as ints, as comma-separated text or as list
        /// entries, and the member names are what GetElementEnumString returns. Values 14 to 19
        /// have no member, so they name nothing and collect nothing.
        /// </summary>
        enum ElementType
        {
            /// <summary>
            /// Code 0 collects both structural and architectural column instances, with two queries
            /// appended in that order.
            /// </summary>
            柱 = 0,
            梁 = 1,
            墙 = 2,
            筏板 = 3,
            楼板 = 4,
            独立基础 = 5,
            /// <summary>
            /// Code 6 runs the same structural framing query as code 1, so asking for both codes
            /// returns every beam id twice.
            /// </summary>
            基础梁 = 6,
            条形基础 = 7,

            门 = 8,
            窗 = 9,
            洞 = 10,
            楼板边 = 11,
            屋顶 = 12,
            楼梯 = 13,

            轴网 = 20,
            平面视图 = 21,
            /// <summary>
            /// 28 is placed among the view codes in source order only; the numeric value is what
            /// callers send.
            /// </summary>
            剖面图 = 28,
            明细表 = 22,
            /// <summary>
            /// No collection case handles 23, so asking for it yields an empty list.
            /// </summary>
            房间设置 = 23,
            项目信息 = 24,
            标高 = 25,

            房间 = 26,
            房间标注 = 27,
            /// <summary>
            /// 100 and 200 have no collection case either. The name of 200 is compared as a text
            /// token by the two GetAllElementId callers, so the token "200" itself collects
            /// nothing.
            /// </summary>
            类型 = 100,
            构件过滤_包含关键字 = 200
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetElementEnumString(int pelementType)
        {
            // Enum.GetName returns null for a code with no member, e.g. 14.
            return Enum.GetName(typeof (ElementType), pelementType);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetElementEnumString(string pelementType)
        {
            // Input "0,2" gives "柱墙": names are joined with no separator, and codes without a
            // member add nothing. A token that is not an integer makes Convert.ToInt32 throw
            // FormatException.
            var str = "";
            foreach (var s in pelementType.Split(','))
            {
                str += Enum.GetName(typeof (ElementType), Convert.ToInt32(s));
            }
            return str;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetElementEnumString(List<int> pelementType)
        {
            // Uses the same concatenation as the string overload, without any parsing step.
            var str = "";
            foreach (var s in pelementType)
            {
                str += Enum.GetName(typeof (ElementType), s);
            }
            return str;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ElementId> GetElementIdListByEnum(Document doc, int pElementType)
        {
            // Starts empty and is returned unchanged for a code with no case, so an unknown code
            // gives an empty list rather than an error.
            var elements = new List<ElementId>();
            switch ((ElementType) pElementType)
            {
                case ElementType.柱:
                    var collectorColumn1 = new FilteredElementCollector(doc)
                        .OfClass(typeof (FamilyInstance))
                        .OfCategory(BuiltInCategory.OST_StructuralColumns);
                    elements.AddRange(collectorColumn1.ToElementIds());
                    var collectorColumn2 = new FilteredElementCollector(doc)
                        .OfClass(typeof (FamilyInstance))
                        .OfCategory(BuiltInCategory.OST_Columns);
                    elements.AddRange(collectorColumn2.ToElementIds());
                    break;
                case ElementType.墙:
                    var collectorWall = new FilteredElementCollector(doc)
                        .OfClass(typeof (Wall))
                        .OfCategory(BuiltInCategory.OST_Walls);
                    elements.AddRange(collectorWall.ToElementIds());
                    break;
                case ElementType.梁:
                    var collectorBeam = new FilteredElementCollector(doc)
                        .OfClass(typeof (FamilyInstance))
                        .OfCategory(BuiltInCategory.OST_StructuralFraming);
                    elements.AddRange(collectorBeam.ToElementIds());
                    break;
                case ElementType.楼板:
                    var collectorFloor = new FilteredElementCollector(doc)
                        .OfClass(typeof (Floor))
                        .OfCategory(BuiltInCategory.OST_Floors);
                    elements.AddRange(collectorFloor.ToElementIds());
                    break;
                case ElementType.屋顶:
                    var collectorRoof = new FilteredElementCollector(doc)
                        .OfClass(typeof (FootPrintRoof))
                        .OfCategory(BuiltInCategory.OST_Roofs);
                    elements.AddRange(collectorRoof.ToElementIds());
                    break;
                case ElementType.独立基础:
                    var collectorPadFoundation = new FilteredElementCollector(doc)
                        .OfClass(typeof (FamilyInstance))
                        .OfCategory(BuiltInCategory.OST_StructuralFoundation);
                    elements.AddRange(collectorPadFoundation.ToElementIds());
                    break;
                case ElementType.条形基础:
                    var collectorWallFoundation = new FilteredElementCollector(doc)
                        .OfClass(typeof (WallFoundation))
                        .OfCategory(BuiltInCategory.OST_StructuralFoundation);
                    elements.AddRange(collectorWallFoundation.ToElementIds());
                    break;
                case ElementType.基础梁:
                    var collectorFoundationBeam = new FilteredElementCollector(doc)
                        .OfClass(typeof (FamilyInstance))
                        .OfCategory(BuiltInCategory.OST_StructuralFraming);
                    elements.AddRange(collectorFoundationBeam.ToElementIds());
                    break;
                case ElementType.楼梯:
                    var collectorStair = new FilteredElementCollector(doc)
                        .OfClass(typeof (Stairs))
                        .OfCategory(BuiltInCategory.OST_Stairs);
                    elements.AddRange(collectorStair.ToElementIds());
                    break;
                case ElementType.轴网:
                    var collectorGrid = new FilteredElementCollector(doc)
                        .OfClass(typeof (Grid))
                        .OfCategory(BuiltInCategory.OST_Grids);
                    elements.AddRange(collectorGrid.ToElementIds());
                    break;
                case ElementType.平面视图:
                    // Plan and section views are filtered by class only, with no category, so
                    // every ViewPlan or ViewSection in the document is returned, including
                    // templates.
                    var collectorPlanView = new FilteredElementCollector(doc)
                        .OfClass(typeof (ViewPlan));
                    elements.AddRange(collectorPlanView.ToElementIds());
                    break;
                case ElementType.剖面图:
                    var collectorSectionView = new FilteredElementCollector(doc)
                        .OfClass(typeof (ViewSection));
                    elements.AddRange(collectorSectionView.ToElementIds());
                    break;
                case ElementType.房间:
                    // Rooms and room tags are filtered by category alone, so elements of any class
                    // in that category are kept.
                    var collectorRoom = new FilteredElementCollector(doc)
                        .OfCategory(BuiltInCategory.OST_Rooms);
                    elements.AddRange(collectorRoom.ToElementIds());
                    break;
                case ElementType.房间标注:
                    var collectorTag = new FilteredElementCollector(doc)
                        .OfCategory(BuiltInCategory.OST_RoomTags);
                    elements.AddRange(collectorTag.ToElementIds());
                    break;
                case ElementType.窗:
                    var collectorWindow = new FilteredElementCollector(doc)
                        .OfClass(typeof (FamilyInstance))
                        .OfCategory(BuiltInCategory.OST_Windows);
                    elements.AddRange(collectorWindow.ToElementIds());
                    break;
                case ElementType.明细表:
                    var collectorSchedule = new FilteredElementCollector(doc)
                        .OfClass(typeof (ViewSchedule))
                        .OfCategory(BuiltInCategory.OST_Schedules);
                    elements.AddRange(collectorSchedule.ToElementIds());
                    break;
                case ElementType.项目信息:
                    // Project information is a single element, so this case adds exactly one id.
                    elements.Add(doc.ProjectInformation.Id);
                    break;
                case ElementType.标高:
                    // Levels use WhereElementIsNotElementType instead of a class filter, which
                    // leaves out level types.
                    var collectorLevel = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_Levels)
                        .WhereElementIsNotElementType();
                    elements.AddRange(collectorLevel.ToElementIds());
                    break;
                case ElementType.门:
                    var collectorInsert = new FilteredElementCollector(doc)
                        .OfClass(typeof (FamilyInstance))
                        .OfCategory(BuiltInCategory.OST_Doors);
                    elements.AddRange(collectorInsert.ToElementIds());
                    break;
                case ElementType.楼板边:
                    var collectorEdge = new FilteredElementCollector(doc)
                        .OfClass(typeof (HostedSweep))
                        .OfCategory(BuiltInCategory.OST_EdgeSlab);
                    elements.AddRange(collectorEdge.ToElementIds());
                    break;
                case ElementType.筏板:
                    // Code 3 takes Floor elements in the structural foundation category, while
                    // code 4 takes Floor elements in the floor category. An element has one
                    // category, so the two sets do not overlap.
                    var collectorSlabs = new FilteredElementCollector(doc)
                        .OfClass(typeof (Floor))
                        .OfCategory(BuiltInCategory.OST_StructuralFoundation);
                    elements.AddRange(collectorSlabs.ToElementIds());
                    break;
                case ElementType.洞:
                    // Openings are gathered from four categories in turn: straight-wall, arc-wall,
                    // floor and shaft openings.
                    var collectorOpening1 = new FilteredElementCollector(doc)
                        .OfClass(typeof (Opening))
                        .OfCategory(BuiltInCategory.OST_SWallRectOpening);
                    elements.AddRange(collectorOpening1.ToElementIds());
                    var collectorOpening2 = new FilteredElementCollector(doc)
                        .OfClass(typeof (Opening))
                        .OfCategory(BuiltInCategory.OST_ArcWallRectOpening);
                    elements.AddRange(collectorOpening2.ToElementIds());
                    var collectorOpening3 = new FilteredElementCollector(doc)
                        .OfClass(typeof (Opening))
                        .OfCategory(BuiltInCategory.OST_FloorOpening);
                    elements.AddRange(collectorOpening3.ToElementIds());
                    var collectorOpening4 = new FilteredElementCollector(doc)
                        .OfClass(typeof (Opening))
                        .OfCategory(BuiltInCategory.OST_ShaftOpening);
                    elements.AddRange(collectorOpening4.ToElementIds());
                    break;
            }
            return elements;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ElementId> GetAllElementIdByEnum(Document doc, string pElementTypeStr)
        {
            // Tokens are handled left to right. Numeric codes append ids. The type token replaces
            // everything collected so far with its distinct type ids. The keyword token filters
            // the collection and ends the loop. For example, "2,构件过滤_包含关键字" returns the distinct
            // wall type ids.
            var elements = new List<ElementId>();
            var strs = pElementTypeStr.Split(',');
            foreach (var s in strs)
            {
                if (s == "构件过滤_包含关键字")
                {
                    // The loop does not stop here, so any code after this token appends instance
                    // ids to the type ids.
                    elements = GetAllElementIdFamilys(doc, elements);
                }
                else if (s == "构件过滤_关键字过滤")
                {
                    // The keywords are all the entries after this one, joined again by ',', so
                    // they must be placed last.
                    var str = string.Join(",", strs.Skip(Array.IndexOf(strs, s) + 1));
                    var kwstrs = new List<string> { str };
                    var matchAny = false;
                    if (str.Contains(','))
                    {
                        kwstrs = str.Split(',').ToList();
                    }
                    // '|' is tested after ',', so if both appear the '|' split wins and matching
                    // becomes any-keyword. With no separator the whole text is the one keyword.
                    if (str.Contains('|'))
                    {
                        kwstrs = str.Split('|').ToList();
                        matchAny = true;
                    }
                    // Filters the ids gathered so far by ele.Name; if the type token came earlier,
                    // these are type names. Keywords "A,B" keep only names containing both texts,
                    // while "A|B" keeps names containing either.
                    var elementIds = new List<ElementId>();
                    foreach (ElementId id in elements)
                    {
                        var ele = doc.GetElement(id);
                        if (matchAny)
                        {
                            foreach (var kwstr in kwstrs)
                            {
                                if (ele.Name.Contains(kwstr))
                                {
                                    elementIds.Add(id);
                                    break;
                                }
                            }
                        }
                        else
                        {
                            // Every keyword must appear in the name. The loop does not stop at the
                            // first miss, but the result is the same.
                            bool isok = true;
                            foreach (var kwstr in kwstrs)
                            {
                                if (!ele.Name.Contains(kwstr))
                                {
                                    isok = false;
                                }
                            }
                            if (isok)
                            {
                                elementIds.Add(id);
                            }
                        }
                    }
                    elements = elementIds;
                    // Nothing after the keyword token is parsed as a code.
                    break;
                }
                else
                {
                    elements.AddRange(GetElementIdListByEnum(doc, Convert.ToInt32(s)));
                }
                
            }
            return elements;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ElementId> GetAllElementIdByList(Document doc, List<string> pstrs)
        {
            // Token handling matches the string overload with two differences. The type token ends
            // the loop. The keyword text is the list's last entry, which may itself contain ',' or
            // '|'.
            var elements = new List<ElementId>();
            foreach (var s in pstrs)
            {
                if (s == "构件过滤_包含关键字")
                {
                    elements = GetAllElementIdFamilys(doc, elements);
                    break;
                }
                if (s == "构件过滤_关键字过滤")
                {
                    // If the filter token is the final entry, the keyword becomes the token text
                    // itself. Entries between the filter token and the last one are neither parsed
                    // nor used.
                    var str = pstrs.Last();
                    var kwstrs = new List<string> { str };
                    var matchAny = false;
                    if (str.Contains(','))
                    {
                        kwstrs = str.Split(',').ToList();
                    }
                    if (str.Contains('|'))
                    {
                        kwstrs = str.Split('|').ToList();
                        matchAny = true;
                    }
                    var elementIds = new List<ElementId>();
                    foreach (ElementId id in elements)
                    {
                        var ele = doc.GetElement(id);
                        if (matchAny)
                        {
                            foreach (var kwstr in kwstrs)
                            {
                                if (ele.Name.Contains(kwstr))
                                {
                                    elementIds.Add(id);
                                    break;
                                }
                            }
                        }
                        else
                        {
                            bool isok = true;
                            foreach (var kwstr in kwstrs)
                            {
                                if (!ele.Name.Contains(kwstr))
                                {
                                    isok = false;
                                }
                            }
                            if (isok)
                            {
                                elementIds.Add(id);
                            }
                        }
                    }
                    elements = elementIds;
                    break;
                }

                elements.AddRange(GetElementIdListByEnum(doc, Convert.ToInt32(s)));
            }
            return elements;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ElementId> GetAllElementIdFamilys(Document doc, List<ElementId> elements)
        {
            // Maps each element to its type id and keeps the first occurrence of each, in input
            // order. For example, three walls of two types give two ids. Elements with no type all
            // contribute InvalidElementId, once.
            var elementids = new List<ElementId>();
            var ids = new List<int>();
            foreach (var elementId in elements)
            {
                var element = doc.GetElement(elementId);
                var typeId = element.GetTypeId();
                var id = typeId.IntegerValue;
                if (!ids.Contains(id))
                {
                    ids.Add(id);
                    elementids.Add(typeId);
                }
            }
            return elementids;
        }

        //获取视图上的标注
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static Dictionary<int, List<ElementId>> GetDimensionOnView(Document doc, List<ElementId> elements)
        {
            // Keys are the integer values of the input ids, and those ids must be views, because
            // the collector constructor that takes a view id scopes the query to that view's
            // visible elements. A view id given twice, with dimensions, makes Dictionary.Add
            // throw.
            var dimensionsByView = new Dictionary<int, List<ElementId>>();
            foreach (var elementId in elements)
            {
                var collector = new FilteredElementCollector(doc, elementId).OfCategory(BuiltInCategory.OST_Dimensions).WhereElementIsNotElementType();
                var dimensions = collector.Cast<Dimension>().Where(d => d != null).ToList();

                // Views with no dimensions get no key at all.
                if (dimensions.Count > 0)
                    dimensionsByView.Add(elementId.IntegerValue, dimensions.Select(x=>x.Id).ToList());
            }
            return dimensionsByView;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void GetAllElementIdByEnum(Document doc,
            int pElementType, Dictionary<int, IList<ElementId>> AllElementIdDic)
        {
            // The ids are collected fresh on each call, and an existing entry for the code is
            // replaced, not merged.
            var elements = GetElementIdListByEnum(doc, pElementType);
            if (AllElementIdDic.ContainsKey(pElementType))
            {
                AllElementIdDic[pElementType] = elements;
            }
            else
            {
                AllElementIdDic.Add(pElementType, elements);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<Element> GetStudentElement(Document mdoc, 
            Document Tdoc, int pid, View3D V3D = null)
        {
            // The element comes from Tdoc by integer id, but the search runs in mdoc, so the box
            // coordinates taken in Tdoc are used in mdoc unchanged.
            var element = Tdoc.GetElement(new ElementId(pid));
            View curv = null;
            if (V3D == null)
            {
                // Without a 3D view the box is taken in the element's owner view. For a model
                // element that id is invalid, so curv is null and get_BoundingBox returns the
                // model box.
                curv = (View)Tdoc.GetElement(element.OwnerViewId);
            }
            else
            {
                curv = V3D;
            }
            var box = element.get_BoundingBox(curv);
            // The category id is cast to BuiltInCategory, so the match follows the element's
            // built-in category.
            return GetElementByBoxAndCategory(mdoc,
                (BuiltInCategory)element.Category.Id.IntegerValue, box);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<Element> GetElementByBoxAndCategory(Document doc,
            BuiltInCategory category, BoundingBoxXYZ box)
        {
            // Only Min and Max are used, and box.Transform is not applied. Any element of the
            // category whose bounding box meets this outline is returned, including partial
            // overlaps.
            var filter = new BoundingBoxIntersectsFilter(
                new Outline(box.Min, box.Max));
            var collector = new FilteredElementCollector(doc).OfCategory(category).WherePasses(filter);
            return collector.ToElements().ToList();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<Solid> GetSolidFromInstance(Document doc, Element elem)
        {
            var solids = new List<Solid>();
            Solid oSolid = null;
            Application app = doc.Application;
            Options geomOptions = app.Create.NewGeometryOptions();
            // Only solids are read, so references are not computed. doc serves only to reach the
            // Application that creates the options.
            geomOptions.ComputeReferences = false;

            // An invalid element, such as a deleted one, gives an empty list without any geometry
            // call.
            if (!elem.IsValidObject) return solids;
            var geomElem = elem.get_Geometry(geomOptions);
            if (geomElem != null && geomElem.Count() > 0)
            {
                bool hasSolid = false;
                foreach (var o in geomElem)
                {
                    if (o is Solid)
                    {
                        oSolid = o as Solid;
                        // Solids with no faces or edges are skipped, so empty solids are not
                        // returned.
                        if (oSolid.Faces.Size > 0 && oSolid.Edges.Size > 0)
                        {
                            hasSolid = true;
                            solids.Add(oSolid);
                        }
                    }
                }
                // Instance geometry is read only when the first pass found no usable solid. An
                // element with both direct solids and nested instances therefore returns just the
                // direct ones, and the descent goes one level deep.
                if (!hasSolid)
                {
                    foreach (var o in geomElem)
                    {
                        GeometryInstance geomInst = o as GeometryInstance;
                        if (geomInst != null)
                        {
                            GeometryElement gsTransElem = geomInst.Symbol?.get_Geometry(geomOptions);
                            if (gsTransElem != null)
                            {
                                // Symbol geometry is in the family's own coordinates, and applying
                                // the instance transform places the solids in model space.
                                gsTransElem = gsTransElem.GetTransformed(geomInst.Transform);

                                foreach (var geomObjTrans in gsTransElem)
                                {
                                    Solid s = geomObjTrans as Solid;
                                    if (s != null)
                                    {
                                        if (s.Faces.Size > 0 && s.Edges.Size > 0)
                                        {
                                            solids.Add(s);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return solids;
        }
    }
}
