// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// the model file. A .rvt (project) or .rfa (family) file of the stand-in is plain XML of its own:
//
// <model version="2022" family="false" guid="(document guid, optional)" active-view="(id)">
//   <schema guid="GUID" name="LX"><field name="ZGProperties" container="Map"/></schema>
//   <element id="3" class="Level" name="L1" category="OST_Levels">
//     <param bip="LEVEL_ELEV" storage="Double" value="0"/>
//   </element>
//   <element id="10" class="Family" name="Column" category="OST_StructuralColumns"/>
//   <element id="11" class="FamilySymbol" name="400x400" family="10" category="OST_StructuralColumns">
//     <param name="b" storage="Double" value="1.3123"/>
//   </element>
//   <element id="12" class="FamilyInstance" type="11" level="3" category="OST_StructuralColumns"
//            point="0 0 0" box="-0.65 -0.65 0 0.65 0.65 10">
//     <entity schema="GUID"><field name="ZGProperties"><item key="ZGCODE" value="KZ"/></field></entity>
//   </element>
// </model>
//
// Element attributes, all optional but class: id, class (the API class name: Level, Grid, Wall,
// WallType, Floor, FloorType, RoofType, FamilyInstance, FamilySymbol, Family, TextNoteType, TextNote,
// Material, View3D, ViewPlan, ViewSection, ViewFamilyType, ProjectInfo, Group, GroupType, ...), name,
// category (BuiltInCategory name or number), type, level, view (owner view id), family (of a
// FamilySymbol), family-name (of a system type such as WallType), active="false" (a FamilySymbol not
// yet activated), uid, point="x y z", rotation (radians), line="x0 y0 z0 x1 y1 z1",
// arc="x0 y0 z0 x1 y1 z1 xm ym zm" (ends and a point on the arc), box="minx miny minz maxx maxy maxz",
// size (a FamilySymbol's box around its insertion point, same form), members="ids"
// (Group), joined="ids", refs="ids" (Dimension), template="true" (View),
// view-family (ViewFamilyType: ThreeDimensional), text and width (TextNote), height
// (Wall), structural (FamilyInstance: Column, Beam...), path (RevitLinkType), color="r g b"
// (Material), elevation (Level, same as the LEVEL_ELEV parameter).
// Children of an element: <param bip="NAME or number" | name="..." storage="Double|Integer|String|ElementId"
// value="..."/>; <entity schema="GUID"> with <field name value/>, a map field holding <item key value/>,
// a list field holding <item value/>; <layer width function material/> (compound structure of a wall,
// floor or roof type); a nested <model family="true"> (the family document a Family was loaded from).
// A family file (.rfa, family="true") gives its family's category in the root's category attribute
// and lists <familyparam name storage instance/> and <familytype name> holding <param name storage
// value/> (the types' values); its Extrusion elements give the size of the family's instances. A
// family loaded from a file takes the file's name.
// Lengths are in feet, angles in radians, numbers in invariant culture.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Structure;

namespace Autodesk.Revit.DB
{
    internal static partial class ModelFile
    {
        // Hooks for other parts of the stand-in that keep more state in the model file.
        static partial void ReadMore(Element e, XElement x);
        static partial void WriteMore(Element e, XElement x);

        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        static readonly Dictionary<string, Type> classes = typeof(Element).Assembly.GetTypes()
            .Where(t => typeof(Element).IsAssignableFrom(t)).ToDictionary(t => t.Name);

        internal static Document Read(Application app, string path)
        {
            XElement root;
            try { root = XDocument.Load(path).Root; }
            catch (Exception ex) { throw new Autodesk.Revit.Exceptions.InvalidOperationException("Not a model file of the stand-in: " + path + " (" + ex.Message + ")"); }
            var doc = Load(app, root, null, NameOf(path), null);
            doc.PathName = path;
            doc.Title = NameOf(path);
            return doc;
        }

        // The file name without folder and extension; the code writes paths with '\\'.
        internal static string NameOf(string path) => Path.GetFileNameWithoutExtension(path.Substring(path.LastIndexOfAny(new[] { '/', '\\' }) + 1));

        internal static Document Load(Application app, XElement root, bool? family, string name, ElementId category)
        {
            var doc = new Document(app, family ?? (string)root.Attribute("family") == "true") { loading = true };
            if (root.Attribute("guid") != null) doc.guid = (string)root.Attribute("guid");
            foreach (var s in root.Elements("schema")) ReadSchema(s);
            foreach (var x in root.Elements("element")) doc.Add(ReadElement(x));
            if (doc.IsFamilyDocument)
            {
                var owner = doc.OwnerFamily ?? doc.Add(new Family { name = name });
                owner.categoryId = owner.categoryId ?? category ?? Cat((string)root.Attribute("category"));
                owner.fparams = root.Elements("familyparam").Select(p => new FamilyParameter((string)p.Attribute("name"),
                    Storage(p), (string)p.Attribute("instance") == "true")).ToList();
                owner.types = root.Elements("familytype").Select(t =>
                {
                    var ft = new FamilyType((string)t.Attribute("name"));
                    foreach (var p in t.Elements("param")) ft.values[(string)p.Attribute("name")] = Value(p);
                    return ft;
                }).ToList();
                owner.currentType = owner.types.FirstOrDefault()?.Name;
            }
            else
            {
                if (doc.ProjectInformation == null) doc.Add(new ProjectInfo { name = "Project Information", categoryId = new ElementId(BuiltInCategory.OST_ProjectInformation) });
                if (doc.ActiveProjectLocation == null) doc.Add(new ProjectLocation { name = "Internal" });
            }
            if (root.Attribute("active-view") != null) doc.activeViewId = new ElementId((int)root.Attribute("active-view"));
            doc.loading = false;
            return doc;
        }

        static void ReadSchema(XElement x)
        {
            var guid = new Guid((string)x.Attribute("guid"));
            if (Schema.Lookup(guid) != null) return;
            var b = new SchemaBuilder(guid);
            b.SetSchemaName((string)x.Attribute("name") ?? "Schema");
            foreach (var f in x.Elements("field"))
            {
                var n = (string)f.Attribute("name");
                switch ((string)f.Attribute("container"))
                {
                    case "Map": b.AddMapField(n, typeof(string), typeof(string)); break;
                    case "Array": b.AddArrayField(n, typeof(string)); break;
                    default: b.AddSimpleField(n, typeof(string)); break;
                }
            }
            b.Finish();
        }

        static Element ReadElement(XElement x)
        {
            var cls = (string)x.Attribute("class");
            if (!classes.TryGetValue(cls ?? "", out var type)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("Unknown element class in model file: " + cls);
            var e = (Element)Activator.CreateInstance(type, true);
            string A(string n) => (string)x.Attribute(n);
            if (A("id") != null) e.id = new ElementId(int.Parse(A("id")));
            e.name = A("name") ?? "";
            e.uniqueId = A("uid");
            e.categoryId = Cat(A("category"));
            e.typeId = Id(A("type"));
            e.levelId = Id(A("level"));
            e.ownerViewId = Id(A("view"));
            e.point = A("point") == null ? null : Points(A("point"))[0];
            e.rotation = A("rotation") == null ? 0 : double.Parse(A("rotation"), Inv);
            if (A("line") != null) { var p = Points(A("line")); e.curve = Line.CreateBound(p[0], p[1]); }
            if (A("arc") != null) { var p = Points(A("arc")); e.curve = Arc.Create(p[0], p[1], p[2]); }
            if (A("box") != null) { var p = Points(A("box")); e.boxMin = p[0]; e.boxMax = p[1]; }
            e.joined = Ids(A("joined"));
            foreach (var p in x.Elements("param")) e.pars[Key(p)] = Value(p);
            foreach (var en in x.Elements("entity")) e.entities.Add(ReadEntity(en));
            switch (e)
            {
                case ElementType t:
                    t.familyName = A("family-name") ?? "";
                    if (t is FamilySymbol s)
                    {
                        s.familyId = Id(A("family"));
                        s.active = A("active") != "false";
                        if (A("size") != null) { var p = Points(A("size")); s.sizeMin = p[0]; s.sizeMax = p[1]; }
                    }
                    if (t is HostObjAttributes h && x.Elements("layer").Any())
                        h.structure = CompoundStructure.CreateSimpleCompoundStructure(x.Elements("layer").Select(l => new CompoundStructureLayer(
                            double.Parse((string)l.Attribute("width"), Inv),
                            (MaterialFunctionAssignment)Enum.Parse(typeof(MaterialFunctionAssignment), (string)l.Attribute("function") ?? "Structure"),
                            Id((string)l.Attribute("material")))).ToList());
                    if (t is ViewFamilyType v) v.viewFamily = (ViewFamily)Enum.Parse(typeof(ViewFamily), A("view-family") ?? "Invalid");
                    if (t is RevitLinkType link) link.path = A("path");
                    break;
                case Level l when A("elevation") != null: l.pars[(int)BuiltInParameter.LEVEL_ELEV] = double.Parse(A("elevation"), Inv); break;
                case View view: view.template = A("template") == "true"; break;
                case TextElement t: t.text = A("text") ?? ""; t.width = A("width") == null ? 0 : double.Parse(A("width"), Inv); break;
                case Wall w: if (A("height") != null) w.height = double.Parse(A("height"), Inv); break;
                case FamilyInstance i when A("structural") != null: i.structuralType = (StructuralType)Enum.Parse(typeof(StructuralType), A("structural")); break;
                case Family f: f.source = x.Element("model"); break;
                case Group g: g.members = Ids(A("members")); break;
                case Material m when A("color") != null: var c = A("color").Split(' ').Select(byte.Parse).ToArray(); m.color = new Color(c[0], c[1], c[2]); break;
                case Dimension d: d.references = Ids(A("refs")).Select(i => new Reference(i, null)).ToArray(); break;
            }
            ReadMore(e, x);
            return e;
        }

        static Entity ReadEntity(XElement x)
        {
            var schema = Schema.Lookup(new Guid((string)x.Attribute("schema"))) ?? throw new Autodesk.Revit.Exceptions.InvalidOperationException("No schema " + (string)x.Attribute("schema") + " in the model file.");
            var entity = new Entity(schema);
            foreach (var f in x.Elements("field"))
            {
                var field = schema.GetField((string)f.Attribute("name"));
                if (field == null) continue;
                entity.values[field.FieldName] =
                    field.ContainerType == ContainerType.Map ? f.Elements("item").ToDictionary(i => (string)i.Attribute("key"), i => (string)i.Attribute("value"))
                    : field.ContainerType == ContainerType.Array ? f.Elements("item").Select(i => (string)i.Attribute("value")).ToList()
                    : (object)((string)f.Attribute("value") ?? "");
            }
            return entity;
        }

        internal static void Write(Document doc, string path) => new XDocument(Save(doc)).Save(path);

        internal static XElement Save(Document doc)
        {
            var root = new XElement("model", new XAttribute("version", doc.app.VersionNumber), new XAttribute("family", doc.IsFamilyDocument ? "true" : "false"), new XAttribute("guid", doc.guid));
            if (doc.activeViewId != null) root.Add(new XAttribute("active-view", doc.activeViewId.IntegerValue));
            var owner = doc.OwnerFamily;
            if (owner != null)
            {
                foreach (var p in owner.fparams)
                    root.Add(new XElement("familyparam", new XAttribute("name", p.name), new XAttribute("storage", p.storage), new XAttribute("instance", p.instance ? "true" : "false")));
                foreach (var t in owner.types)
                    root.Add(new XElement("familytype", new XAttribute("name", t.Name), t.values.Select(kv => Param("name", kv.Key, kv.Value))));
            }
            var schemas = doc.elements.Values.SelectMany(e => e.entities).Select(en => Schema.Lookup(en.SchemaGUID) ?? en.Schema).GroupBy(s => s.GUID).Select(g => g.First());
            foreach (var s in schemas)
                root.Add(new XElement("schema", new XAttribute("guid", s.GUID), new XAttribute("name", s.SchemaName),
                    s.ListFields().Select(f => new XElement("field", new XAttribute("name", f.FieldName), new XAttribute("container", f.ContainerType)))));
            foreach (var e in doc.elements.Values) root.Add(WriteElement(e));
            return root;
        }

        static XElement WriteElement(Element e)
        {
            var x = new XElement("element", new XAttribute("id", e.id.IntegerValue), new XAttribute("class", e.GetType().Name));
            void A(string n, object v) { if (v != null) x.Add(new XAttribute(n, v is double d ? d.ToString("R", Inv) : v)); }
            string IdText(ElementId id) => id == null || id.IntegerValue == -1 ? null : id.IntegerValue.ToString();
            string IdsText(IEnumerable<ElementId> ids) => ids.Any() ? string.Join(" ", ids.Select(i => i.IntegerValue)) : null;
            A("name", e.name == "" ? null : e.name);
            A("uid", e.uniqueId);
            A("category", e.categoryId == null ? null : CatName(e.categoryId));
            A("type", IdText(e.typeId));
            A("level", IdText(e.levelId));
            A("view", IdText(e.ownerViewId));
            A("point", e.point == null ? null : Text(e.point));
            A("rotation", e.rotation == 0 ? (object)null : e.rotation);
            if (e.curve is Line) A("line", Text(e.curve.GetEndPoint(0), e.curve.GetEndPoint(1)));
            if (e.curve is Arc arc) A("arc", Text(arc.GetEndPoint(0), arc.GetEndPoint(1), arc.Center + (((arc.GetEndPoint(0) + arc.GetEndPoint(1)) / 2 - arc.Center).IsZeroLength() ? arc.YDirection : ((arc.GetEndPoint(0) + arc.GetEndPoint(1)) / 2 - arc.Center).Normalize()) * arc.Radius));
            A("box", e.boxMin == null ? null : Text(e.boxMin, e.boxMax));
            A("joined", IdsText(e.joined));
            switch (e)
            {
                case ElementType t:
                    A("family-name", t.familyName == "" ? null : t.familyName);
                    if (t is FamilySymbol s)
                    {
                        A("family", IdText(s.familyId));
                        A("active", s.active ? null : "false");
                        A("size", s.sizeMin == null ? null : Text(s.sizeMin, s.sizeMax));
                    }
                    if (t is HostObjAttributes h && h.structure != null)
                        x.Add(h.structure.GetLayers().Select(l => new XElement("layer", new XAttribute("width", l.Width.ToString("R", Inv)), new XAttribute("function", l.Function), IdText(l.MaterialId) == null ? null : new XAttribute("material", IdText(l.MaterialId)))));
                    if (t is ViewFamilyType v) A("view-family", v.viewFamily);
                    if (t is RevitLinkType link) A("path", link.path);
                    break;
                case View view: A("template", view.template ? "true" : null); break;
                case TextElement t: A("text", t.text); A("width", t.width == 0 ? (object)null : t.width); break;
                case Wall w: A("height", w.height); break;
                case FamilyInstance i: A("structural", i.structuralType); break;
                case Family f: if (f.source != null && !e.doc.IsFamilyDocument) x.Add(new XElement(f.source)); break;
                case Group g: A("members", IdsText(g.members)); break;
                case Material m: A("color", m.color.Red + " " + m.color.Green + " " + m.color.Blue); break;
                case Dimension d: A("refs", IdsText(d.references.Select(r => r.ElementId))); break;
            }
            WriteMore(e, x);
            foreach (var kv in e.pars) x.Add(kv.Key is int n ? Param("bip", Enum.IsDefined(typeof(BuiltInParameter), n) ? ((BuiltInParameter)n).ToString() : n.ToString(), kv.Value) : Param("name", (string)kv.Key, kv.Value));
            foreach (var en in e.entities)
                x.Add(new XElement("entity", new XAttribute("schema", en.SchemaGUID), en.values.Select(kv => new XElement("field", new XAttribute("name", kv.Key),
                    kv.Value is Dictionary<string, string> map ? map.Select(i => new XElement("item", new XAttribute("key", i.Key), new XAttribute("value", i.Value ?? ""))).Cast<object>()
                    : kv.Value is List<string> list ? list.Select(i => new XElement("item", new XAttribute("value", i ?? ""))).Cast<object>()
                    : new object[] { new XAttribute("value", kv.Value ?? "") }))));
            return x;
        }

        static XElement Param(string keyAttr, string key, object value) =>
            new XElement("param", new XAttribute(keyAttr, key), new XAttribute("storage", DB.Parameter.StorageOf(value)),
                new XAttribute("value", value is double d ? d.ToString("R", Inv) : value is ElementId id ? id.IntegerValue.ToString() : Convert.ToString(value, Inv)));

        static object Key(XElement p)
        {
            var bip = (string)p.Attribute("bip");
            if (bip == null) return (string)p.Attribute("name");
            return int.TryParse(bip, out var n) ? n : (int)(BuiltInParameter)Enum.Parse(typeof(BuiltInParameter), bip);
        }
        static StorageType Storage(XElement p) => (StorageType)Enum.Parse(typeof(StorageType), (string)p.Attribute("storage") ?? "String");
        static object Value(XElement p)
        {
            var v = (string)p.Attribute("value") ?? "";
            switch (Storage(p))
            {
                case StorageType.Double: return double.Parse(v, Inv);
                case StorageType.Integer: return int.Parse(v, Inv);
                case StorageType.ElementId: return new ElementId(int.Parse(v, Inv));
                default: return v;
            }
        }
        static ElementId Cat(string text) =>
            text == null ? null : int.TryParse(text, out var n) ? new ElementId(n) : new ElementId((BuiltInCategory)Enum.Parse(typeof(BuiltInCategory), text));
        static string CatName(ElementId id) => Enum.IsDefined(typeof(BuiltInCategory), id.IntegerValue) ? ((BuiltInCategory)id.IntegerValue).ToString() : id.IntegerValue.ToString();
        static ElementId Id(string text) => text == null ? ElementId.InvalidElementId : new ElementId(int.Parse(text));
        static ElementId[] Ids(string text) => text == null ? new ElementId[0] : text.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(i => new ElementId(int.Parse(i))).ToArray();
        static XYZ[] Points(string text)
        {
            var n = text.Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries).Select(v => double.Parse(v, Inv)).ToArray();
            return Enumerable.Range(0, n.Length / 3).Select(i => new XYZ(n[3 * i], n[3 * i + 1], n[3 * i + 2])).ToArray();
        }
        static string Text(params XYZ[] points) => string.Join(" ", points.Select(p => p.X.ToString("R", Inv) + " " + p.Y.ToString("R", Inv) + " " + p.Z.ToString("R", Inv)));
    }
}
