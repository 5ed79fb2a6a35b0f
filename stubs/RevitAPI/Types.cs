// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// the element classes of a model (levels, grids, host objects and their types, annotations,
// views, groups, materials, links). Each holds only what the project reads or writes.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public partial class Level : Element
    {
        public double Elevation => ParamDouble(BuiltInParameter.LEVEL_ELEV);
        public Reference GetPlaneReference() => new Reference(id, new Plane(new XYZ(0, 0, Elevation)));
    }

    public partial class Grid : Element
    {
        public Curve Curve => curve;
    }

    public partial class CompoundStructureLayer
    {
        public CompoundStructureLayer() { }
        internal CompoundStructureLayer(double width, MaterialFunctionAssignment function, ElementId materialId) { Width = width; Function = function; MaterialId = materialId; }
        public double Width { get; set; }
        public MaterialFunctionAssignment Function { get; set; }
        public ElementId MaterialId { get; set; } = ElementId.InvalidElementId;
        internal CompoundStructureLayer Copy() => new CompoundStructureLayer(Width, Function, MaterialId);
    }

    public partial class CompoundStructure
    {
        List<CompoundStructureLayer> layers = new List<CompoundStructureLayer>();
        /// <summary>
        /// This factory is internal in this stub, unlike Revit, where it is public.
        /// </summary>
        internal static CompoundStructure CreateSimpleCompoundStructure(IList<CompoundStructureLayer> layers)
        {
            var cs = new CompoundStructure();
            cs.SetLayers(layers);
            return cs;
        }
        public IList<CompoundStructureLayer> GetLayers() => layers.Select(l => l.Copy()).ToList();
        public void SetLayers(IList<CompoundStructureLayer> layers) => this.layers = layers.Select(l => l.Copy()).ToList();
        public int StructuralMaterialIndex { get; set; } = -1;
        internal double GetWidth() => layers.Sum(l => l.Width);
        internal CompoundStructure Copy() => new CompoundStructure { layers = GetLayers().ToList(), StructuralMaterialIndex = StructuralMaterialIndex };
    }

    public partial class HostObjAttributes : ElementType
    {
        internal CompoundStructure structure;
        public CompoundStructure GetCompoundStructure() => structure?.Copy() ?? new CompoundStructure();
        public void SetCompoundStructure(CompoundStructure structure) { Touch(); this.structure = structure.Copy(); }
    }

    public partial class WallType : HostObjAttributes { public double Width => structure?.GetWidth() ?? 0; }
    public partial class FloorType : HostObjAttributes { }
    public partial class RoofType : HostObjAttributes { }
    public partial class SlabEdgeType : ElementType { }
    public partial class Floor : Element { }
    public partial class RoofBase : Element { }
    public partial class FootPrintRoof : RoofBase { }

    public partial class Wall : Element
    {
        internal double height = 10;
        internal bool joinAllowed0 = true, joinAllowed1 = true;
        public WallType WallType => doc.GetElement(typeId) as WallType;
        public double Width => WallType?.Width ?? 0;
        // A wall drawn along the curve on the level, of the document's first wall type.
        public static Wall Create(Document document, Curve curve, ElementId levelId, bool structural)
        {
            // The stub takes the first wall type in the document's element order and ignores the
            // structural flag, unlike Revit, which uses the document's default wall type and makes
            // the wall structural when asked.
            var type = document.elements.Values.OfType<WallType>().First();
            return document.Add(new Wall { curve = curve, typeId = type.Id, levelId = levelId, categoryId = new ElementId(BuiltInCategory.OST_Walls) });
        }
        internal override bool GetBox(out XYZ min, out XYZ max)
        {
            if (boxMin != null || curve == null) return base.GetBox(out min, out max);
            var a = curve.GetEndPoint(0); var b = curve.GetEndPoint(1);
            var side = (b - a).CrossProduct(XYZ.BasisZ).Normalize() * (Width / 2);
            var pts = new[] { a + side, a - side, b + side, b - side };
            var z = (doc.GetElement(levelId) as Level)?.Elevation ?? a.Z;
            min = new XYZ(pts.Min(p => p.X), pts.Min(p => p.Y), z);
            max = new XYZ(pts.Max(p => p.X), pts.Max(p => p.Y), z + height);
            return true;
        }
    }

    public static partial class WallUtils
    {
        public static bool IsWallJoinAllowedAtEnd(Wall wall, int end) => end == 0 ? wall.joinAllowed0 : wall.joinAllowed1;
        public static void DisallowWallJoinAtEnd(Wall wall, int end) => SetJoin(wall, end, false);
        static void SetJoin(Wall wall, int end, bool allowed)
        {
            wall.Touch();
            if (end == 0) wall.joinAllowed0 = allowed; else wall.joinAllowed1 = allowed;
        }
    }

    // Geometry joins: each element keeps the ids it is joined to.
    public partial class Element { internal ElementId[] joined = new ElementId[0]; }
    public static partial class JoinGeometryUtils
    {
        public static ICollection<ElementId> GetJoinedElements(Document document, Element element) => element.joined.ToList();
        public static void JoinGeometry(Document document, Element first, Element second)
        {
            if (first.joined.Contains(second.Id)) throw new ArgumentException("The elements are joined already.");
            first.Touch(); second.Touch();
            first.joined = first.joined.Append(second.Id).ToArray();
            second.joined = second.joined.Append(first.Id).ToArray();
        }
        public static void UnjoinGeometry(Document document, Element first, Element second)
        {
            if (!first.joined.Contains(second.Id)) throw new ArgumentException("The elements are not joined.");
            first.Touch(); second.Touch();
            first.joined = first.joined.Where(i => i != second.Id).ToArray();
            second.joined = second.joined.Where(i => i != first.Id).ToArray();
        }
    }

    public partial class Color
    {
        public Color(byte red, byte green, byte blue) { Red = red; Green = green; Blue = blue; }
        public byte Red { get; set; }
        public byte Green { get; set; }
        public byte Blue { get; set; }
    }

    public partial class FillPattern
    {
        public FillPattern(string name, FillPatternTarget target, FillPatternHostOrientation hostOrientation, double angle, double spacing1, double spacing2)
        {
            Name = name; Target = target; HostOrientation = hostOrientation; Angle = angle; Spacing1 = spacing1; Spacing2 = spacing2;
        }
        internal string Name { get; }
        internal FillPatternTarget Target { get; }
        internal FillPatternHostOrientation HostOrientation { get; }
        internal double Angle { get; }
        internal double Spacing1 { get; }
        internal double Spacing2 { get; }
    }

    public partial class FillPatternElement : Element
    {
        internal FillPattern pattern;
        public static FillPatternElement Create(Document document, FillPattern fillPattern) =>
            document.Add(new FillPatternElement { name = fillPattern.Name, pattern = fillPattern });
    }

    public partial class FilledRegionType : ElementType
    {
        internal ElementId foregroundPattern = ElementId.InvalidElementId;
        internal Color foregroundColor = new Color(0, 0, 0);
        internal bool masking;
        internal int lineWeight = 1;
        public ElementId ForegroundPatternId { get => foregroundPattern; set { Touch(); foregroundPattern = value; } }
        public Color ForegroundPatternColor { get => Clone(foregroundColor); set { Touch(); foregroundColor = Clone(value); } }
        public bool IsMasking { get => masking; set { Touch(); masking = value; } }
        public int LineWeight { get => lineWeight; set { Touch(); lineWeight = value; } }
        static Color Clone(Color c) => new Color(c.Red, c.Green, c.Blue);
    }

    public partial class TextNoteType : ElementType { }
    public partial class TextElement : Element
    {
        internal string text = "";
        internal double width;
    }

    public partial class TextNoteOptions
    {
        public TextNoteOptions() { }
        public TextNoteOptions(ElementId typeId) { TypeId = typeId; }
        public ElementId TypeId { get; set; } = ElementId.InvalidElementId;
        public HorizontalTextAlignment HorizontalAlignment { get; set; }
        public double Rotation { get; set; }
    }

    public partial class TextNote : TextElement
    {
        internal HorizontalTextAlignment alignment;
        public static TextNote Create(Document document, ElementId viewId, XYZ position, double width, string text, TextNoteOptions options)
        {
            if (!(document.GetElement(options.TypeId) is TextNoteType)) throw new ArgumentException("typeId is not a text note type.");
            return document.Add(new TextNote
            {
                text = text, width = width, point = position, rotation = options.Rotation, alignment = options.HorizontalAlignment,
                typeId = options.TypeId, ownerViewId = viewId, categoryId = new ElementId(BuiltInCategory.OST_TextNotes),
            });
        }
    }

    public partial class Dimension : Element
    {
        internal Reference[] references = new Reference[0];
        internal FamilyParameter label;
        public FamilyParameter FamilyLabel { get => label; set { Touch(); label = value; } }
        public Curve Curve => curve;
    }

    public partial class CurveElement : Element { }
    public partial class ModelCurve : CurveElement { }
    public partial class ModelLine : ModelCurve { }
    public partial class ModelArc : ModelCurve { }

    public partial class GroupType : ElementType { }
    public partial class Group : Element
    {
        internal ElementId[] members = new ElementId[0];
        public IList<ElementId> GetMemberIds() => members.ToList();
    }

    public partial class View : Element
    {
        internal bool template;
        public bool IsTemplate => template;
        internal static T Create<T>(Document document, ElementId viewFamilyTypeId, ViewFamily family) where T : View, new()
        {
            if (!(document.GetElement(viewFamilyTypeId) is ViewFamilyType vft) || vft.ViewFamily != family)
                throw new ArgumentException("viewFamilyTypeId is not a " + family + " view type.");
            return document.Add(new T { name = family + " " + (document.elements.Values.OfType<T>().Count() + 1), typeId = viewFamilyTypeId, categoryId = new ElementId(BuiltInCategory.OST_Views) });
        }
    }
    public partial class View3D : View
    {
        public static View3D CreateIsometric(Document document, ElementId viewFamilyTypeId) => Create<View3D>(document, viewFamilyTypeId, ViewFamily.ThreeDimensional);
    }
    public partial class ViewPlan : View { }
    public partial class ViewSection : View { }
    public partial class ViewFamilyType : ElementType
    {
        internal ViewFamily viewFamily;
        public ViewFamily ViewFamily => viewFamily;
    }

    public partial class Plane : GeometryObject
    {
        internal Plane(XYZ origin) { Origin = origin; }
        public XYZ Origin { get; }
    }

    public partial class SketchPlane : Element
    {
        internal Plane GetPlane() => new Plane(point ?? XYZ.Zero);
        /// <summary>
        /// This overload is private in this stub, unlike Revit, where making a sketch plane from a
        /// plane is public, and only the plane's origin is kept.
        /// </summary>
        static SketchPlane Create(Document document, Plane plane) => document.Add(new SketchPlane { point = plane.Origin });
        public static SketchPlane Create(Document document, Reference reference) =>
            reference.Geometry is Plane p ? Create(document, p) : Create(document, new Plane(document.ReferencePoint(reference)));
    }

    public partial class ProjectInfo : Element { }
    public partial class ProjectLocation : Element { }

    public partial class Material : Element
    {
        internal Color color = new Color(127, 127, 127);
        public Color Color => new Color(color.Red, color.Green, color.Blue);
    }

    public partial class GenericForm : Element
    {
        // A made extrusion keeps its profile's plan box at the sketch plane's height; its solid runs
        // from EXTRUSION_START_PARAM to EXTRUSION_END_PARAM above that. Without those, the box as given.
        internal override bool GetBox(out XYZ min, out XYZ max)
        {
            if (boxMin == null || !pars.ContainsKey((int)BuiltInParameter.EXTRUSION_END_PARAM)) return base.GetBox(out min, out max);
            double z0 = boxMin.Z, a = z0 + ParamDouble(BuiltInParameter.EXTRUSION_START_PARAM), b = z0 + ParamDouble(BuiltInParameter.EXTRUSION_END_PARAM);
            min = new XYZ(boxMin.X, boxMin.Y, Math.Min(a, b));
            max = new XYZ(boxMax.X, boxMax.Y, Math.Max(a, b));
            return true;
        }
    }
    public partial class Extrusion : GenericForm { }

    public abstract partial class ModelPath
    {
        internal string path;
    }
    public partial class FilePath : ModelPath { public FilePath(string path) { this.path = path; } }
    public static partial class ModelPathUtils
    {
        public static ModelPath ConvertUserVisiblePathToModelPath(string path) => new FilePath(path);
        public static string ConvertModelPathToUserVisiblePath(ModelPath path) => path.path;
    }

    public partial class RevitLinkOptions
    {
        /// <summary>
        /// The relative flag is ignored in this stub, unlike Revit, which records whether the
        /// link's path is stored as relative.
        /// </summary>
        public RevitLinkOptions(bool relative) { }
    }
    public partial class LinkLoadResult
    {
        internal LinkLoadResult(ElementId id) { ElementId = id; }
        public ElementId ElementId { get; }
    }

    // A link type keeps the path of the linked model; the linked document opens read-only beside the host.
    public partial class RevitLinkType : ElementType
    {
        internal string path;
        public static LinkLoadResult Create(Document document, ModelPath path, RevitLinkOptions options)
        {
            var file = ModelPathUtils.ConvertModelPathToUserVisiblePath(path);
            if (!System.IO.File.Exists(file)) throw new System.IO.FileNotFoundException("The linked file does not exist: " + file);
            var type = document.Add(new RevitLinkType { path = file, name = ModelFile.NameOf(file) + System.IO.Path.GetExtension(file), familyName = "Revit Link", categoryId = new ElementId(BuiltInCategory.OST_RvtLinks) });
            return new LinkLoadResult(type.Id);
        }
        internal Document LinkDocument => doc.Application.LinkDocument(path);
    }
    public partial class RevitLinkInstance : Element
    {
        public static RevitLinkInstance Create(Document document, ElementId revitLinkTypeId)
        {
            if (!(document.GetElement(revitLinkTypeId) is RevitLinkType)) throw new ArgumentException("Not a link type.");
            return document.Add(new RevitLinkInstance { typeId = revitLinkTypeId, name = document.GetElement(revitLinkTypeId).Name, categoryId = new ElementId(BuiltInCategory.OST_RvtLinks) });
        }
        public Document GetLinkDocument() => (doc.GetElement(typeId) as RevitLinkType)?.LinkDocument;
    }
}
