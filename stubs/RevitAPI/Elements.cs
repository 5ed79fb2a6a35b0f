// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// element ids, categories, elements, parameters and locations. An element keeps its state in
// plain fields so a transaction can snapshot and restore it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace Autodesk.Revit.DB
{
    public partial class ElementId : IEquatable<ElementId>
    {
        public ElementId(int id) { IntegerValue = id; }
        public ElementId(BuiltInCategory category) : this((int)category) { }
        public int IntegerValue { get; }
        public static ElementId InvalidElementId => new ElementId(-1);
        public bool Equals(ElementId other) => !(other is null) && other.IntegerValue == IntegerValue;
        public override bool Equals(object obj) => Equals(obj as ElementId);
        public override int GetHashCode() => IntegerValue;
        public static bool operator ==(ElementId a, ElementId b) => a is null ? b is null : a.Equals(b);
        public static bool operator !=(ElementId a, ElementId b) => !(a == b);
    }

    public partial class Category
    {
        static readonly Dictionary<int, Category> all = new Dictionary<int, Category>();
        Category(int id) { Id = new ElementId(id); }
        public ElementId Id { get; }
        internal static Category Get(ElementId id)
        {
            lock (all)
            {
                if (!all.TryGetValue(id.IntegerValue, out var c)) all[id.IntegerValue] = c = new Category(id.IntegerValue);
                return c;
            }
        }
    }

    public partial class Element
    {
        internal Document doc;
        internal ElementId id;
        internal string name = "";
        internal string uniqueId;
        internal ElementId categoryId;
        internal ElementId typeId = ElementId.InvalidElementId;
        internal ElementId levelId = ElementId.InvalidElementId;
        internal ElementId ownerViewId = ElementId.InvalidElementId;
        internal XYZ boxMin, boxMax;
        internal XYZ point;
        internal double rotation;
        internal Curve curve;
        internal Dictionary<object, object> pars = new Dictionary<object, object>();
        internal List<Entity> entities = new List<Entity>();
        internal bool deleted;

        public ElementId Id => id;
        public Document Document => doc;
        public string Name { get => name; set { Touch(); name = value; } }
        public Category Category => categoryId == null ? null : Category.Get(categoryId);
        public string UniqueId => uniqueId ?? doc.guid + "-" + id.IntegerValue.ToString("x8");
        public bool IsValidObject => !deleted;
        public ElementId OwnerViewId => ownerViewId;
        public virtual ElementId GetTypeId() => typeId;

        // Marks the element changed in the open transaction (and throws outside one).
        internal void Touch() => doc?.Modified(this);

        internal Element Snapshot()
        {
            var copy = (Element)MemberwiseClone();
            copy.pars = new Dictionary<object, object>(pars);
            copy.entities = entities.Select(e => e.Copy()).ToList();
            CopyState(copy);
            return copy;
        }
        internal virtual void CopyState(Element copy) { }
        internal void Restore(Element snapshot)
        {
            for (var t = GetType(); t != null; t = t.BaseType)
                foreach (var f in t.GetFields(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.DeclaredOnly))
                    f.SetValue(this, f.GetValue(snapshot));
        }

        // Parameters: built-in ones are keyed by their number, the others by name.
        public Parameter get_Parameter(BuiltInParameter parameterId) => FindParameter((int)parameterId);
        public Parameter Parameter(BuiltInParameter parameterId) => FindParameter((int)parameterId);
        public Parameter Parameter(int parameterId) => FindParameter(parameterId);
        public Parameter LookupParameter(string name) => FindParameter(name);

        internal Parameter FindParameter(object key)
        {
            if (key is int bip && Derived(bip) is Func<object> derived) return new DB.Parameter(this, key, derived);
            if (pars.TryGetValue(key, out var value)) return new DB.Parameter(this, key, DB.Parameter.StorageOf(value));
            if (key is int n && ParameterTable.Find(GetType(), n) is StorageType st) return new DB.Parameter(this, key, st);
            return null;
        }
        internal virtual Func<object> Derived(int bip)
        {
            switch ((BuiltInParameter)bip)
            {
                case BuiltInParameter.ALL_MODEL_FAMILY_NAME:
                    return () => (this as ElementType ?? doc.GetElement(typeId) as ElementType)?.FamilyName ?? "";
            }
            return null;
        }
        internal object ParamValue(object key, object fallback) => pars.TryGetValue(key, out var v) ? v : fallback;
        internal double ParamDouble(BuiltInParameter bip, double fallback = 0) => ParamValue((int)bip, fallback) is double d ? d : fallback;
        internal ElementId ParamId(BuiltInParameter bip) => ParamValue((int)bip, null) as ElementId;

        // Extensible storage: the element keeps one entity copy per schema.
        public Entity GetEntity(Schema schema) => entities.FirstOrDefault(e => e.SchemaGUID == schema?.GUID)?.Copy(schema) ?? new Entity();
        public void SetEntity(Entity entity)
        {
            if (entity?.Schema == null) throw new ArgumentException("The entity is not valid.");
            Touch();
            entities.RemoveAll(e => e.SchemaGUID == entity.SchemaGUID);
            entities.Add(entity.Copy());
        }
        public bool DeleteEntity(Schema schema)
        {
            if (schema == null || !entities.Any(e => e.SchemaGUID == schema.GUID)) return false;
            Touch();
            entities.RemoveAll(e => e.SchemaGUID == schema.GUID);
            return true;
        }
        public IList<Guid> GetEntitySchemaGuids() => entities.Select(e => e.SchemaGUID).ToList();

        // The box of the element in model coordinates, or false when it has no geometry.
        internal virtual bool GetBox(out XYZ min, out XYZ max)
        {
            min = boxMin; max = boxMax;
            if (min != null) return true;
            if (curve == null) return false;
            var a = curve.GetEndPoint(0); var b = curve.GetEndPoint(1);
            min = new XYZ(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Min(a.Z, b.Z));
            max = new XYZ(Math.Max(a.X, b.X), Math.Max(a.Y, b.Y), Math.Max(a.Z, b.Z));
            return true;
        }
        /// <summary>
        /// The view argument is ignored, so every caller gets the model box. In Revit a view can
        /// yield a box fitted to that view, while null gives the model box.
        /// </summary>
        public BoundingBoxXYZ get_BoundingBox(View view) => GetBox(out var a, out var b) ? new BoundingBoxXYZ { Min = a, Max = b } : null;
        public GeometryElement get_Geometry(Options options)
        {
            // Options are ignored, and the result is one box-shaped Solid spanning the element's
            // bounding box. Revit returns the element's real geometry, shaped by the options
            // passed.
            if (this is ElementType || this is CurveElement || this is Grid || this is Dimension || !GetBox(out var a, out var b)) return null;
            return new GeometryElement(new List<GeometryObject> { new Solid(a, b, this) });
        }
        public GeometryElement Geometry(Options options) => get_Geometry(options);

        // Moves and turns the element's own geometry.
        internal void Apply(Transform t, double turn)
        {
            Touch();
            if (point != null) point = t.OfPoint(point);
            if (curve != null) curve = curve.CreateTransformed(t);
            rotation += turn;
            if (boxMin != null)
            {
                var corners = Solid.Corners(boxMin, boxMax).Select(t.OfPoint).ToList();
                boxMin = new XYZ(corners.Min(p => p.X), corners.Min(p => p.Y), corners.Min(p => p.Z));
                boxMax = new XYZ(corners.Max(p => p.X), corners.Max(p => p.Y), corners.Max(p => p.Z));
            }
        }

        public static ChangeType GetChangeTypeElementAddition() => ChangeType.Addition;
        public static ChangeType GetChangeTypeElementDeletion() => ChangeType.Deletion;
        public static ChangeType GetChangeTypeAny() => ChangeType.Any;
    }

    public partial class ElementType : Element
    {
        internal string familyName = "";
        public virtual string FamilyName => familyName;
        public ElementType Duplicate(string name)
        {
            if (doc.elements.Values.OfType<ElementType>().Any(t => t.GetType() == GetType() && t.FamilyName == FamilyName && t.Name == name))
                throw new ArgumentException("The name \"" + name + "\" is already in use.");
            var copy = (ElementType)Snapshot();
            copy.id = null; copy.uniqueId = null; copy.name = name;
            doc.Add(copy);
            return copy;
        }
    }

    // Built-in parameters an element class always carries, with their storage.
    internal static partial class ParameterTable
    {
        static partial void AddMore();
        static readonly Dictionary<Type, Dictionary<int, StorageType>> table = new Dictionary<Type, Dictionary<int, StorageType>>();
        static void Add(Type t, params (BuiltInParameter, StorageType)[] items) => table[t] = items.ToDictionary(i => (int)i.Item1, i => i.Item2);
        static ParameterTable()
        {
            Add(typeof(Level), (BuiltInParameter.LEVEL_ELEV, StorageType.Double), (BuiltInParameter.LEVEL_IS_STRUCTURAL, StorageType.Integer));
            Add(typeof(Floor), (BuiltInParameter.FLOOR_HAS_SLOPE_ARROW, StorageType.Integer), (BuiltInParameter.FLOOR_HEIGHTABOVELEVEL_PARAM, StorageType.Double));
            Add(typeof(TextNoteType), (BuiltInParameter.TEXT_SIZE, StorageType.Double), (BuiltInParameter.TEXT_FONT, StorageType.String),
                (BuiltInParameter.TEXT_WIDTH_SCALE, StorageType.Double), (BuiltInParameter.TEXT_STYLE_ITALIC, StorageType.Integer),
                (BuiltInParameter.LINE_COLOR, StorageType.Integer), (BuiltInParameter.SKETCH_LINE_STYLE, StorageType.Integer));
            Add(typeof(Family), (BuiltInParameter.FAMILY_NAME_PREFIX, StorageType.Integer));
            Add(typeof(GenericForm), (BuiltInParameter.EXTRUSION_START_PARAM, StorageType.Double), (BuiltInParameter.EXTRUSION_END_PARAM, StorageType.Double));
            Add(typeof(FamilyInstance), (BuiltInParameter.FAMILY_LEVEL_PARAM, StorageType.ElementId), (BuiltInParameter.INSTANCE_SCHEDULE_ONLY_LEVEL_PARAM, StorageType.ElementId));
            Add(typeof(ProjectInfo), (BuiltInParameter.PROJECT_ISSUE_DATE, StorageType.String));
            AddMore();
        }
        internal static StorageType? Find(Type t, int bip)
        {
            for (; t != null; t = t.BaseType)
                if (table.TryGetValue(t, out var d) && d.TryGetValue(bip, out var st)) return st;
            return null;
        }
    }

    public partial class Parameter
    {
        readonly Element element;
        readonly Func<object> derived;
        readonly StorageType storage;
        internal readonly object Key;
        internal Parameter(Element element, object key, StorageType storage) { this.element = element; Key = key; this.storage = storage; }
        internal Parameter(Element element, object key, Func<object> derived) : this(element, key, StorageOf(derived())) { this.derived = derived; }

        public bool IsReadOnly => derived != null;
        object Value => derived != null ? derived() : element.ParamValue(Key, Default(storage));

        public double AsDouble() => Value is double d ? d : Value is int i ? i : 0;
        public int AsInteger() => Value is int i ? i : 0;
        public string AsString() => storage == StorageType.String ? (string)Value : null;
        public ElementId AsElementId() => Value as ElementId ?? ElementId.InvalidElementId;
        public string AsValueString()
        {
            var v = Value;
            if (v is ElementId id) return element.doc.GetElement(id)?.Name ?? "";
            // Numbers come out as plain invariant-culture text here. Revit formats them with the
            // document's display units, so the same value can read differently there.
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        public bool Set(double value) => Store(value);
        public bool Set(int value) => Store(value);
        public bool Set(string value) => Store(value);
        public bool Set(ElementId value) => Store(value);
        public bool SetValueString(string text)
        {
            switch (storage)
            {
                case StorageType.Double: return double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var d) && Store(d);
                case StorageType.Integer: return int.TryParse(text, out var i) && Store(i);
                case StorageType.String: return Store(text);
            }
            return false;
        }

        bool Store(object value)
        {
            if (IsReadOnly) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter is read-only.");
            if (storage == StorageType.Double && value is int i) value = (double)i;
            else if (storage == StorageType.Integer && value is double d) value = (int)Math.Round(d);
            else if (StorageOf(value) != storage) return false;
            element.Touch();
            element.pars[Key] = value;
            return true;
        }

        internal static StorageType StorageOf(object value) =>
            value is double ? StorageType.Double : value is int ? StorageType.Integer : value is string ? StorageType.String
            : value is ElementId ? StorageType.ElementId : StorageType.None;
        internal static object Default(StorageType st) =>
            st == StorageType.Double ? 0.0 : st == StorageType.Integer ? 0 : st == StorageType.String ? "" : (object)ElementId.InvalidElementId;
    }

    public partial class Reference
    {
        public Reference(Element element) { ElementId = element.Id; }
        internal Reference(ElementId id, GeometryObject geometry) { ElementId = id; Geometry = geometry; }
        public ElementId ElementId { get; }
        internal GeometryObject Geometry { get; }
    }

    public static partial class ElementTransformUtils
    {
        public static void MoveElements(Document document, ICollection<ElementId> elementIds, XYZ translation)
        {
            foreach (var id in elementIds) document.GetElement(id).Apply(Transform.CreateTranslation(translation), 0);
        }
        // Turns the element about the axis; the angle counts about the axis direction.
        public static void RotateElement(Document document, ElementId elementId, Line axis, double angle) =>
            document.GetElement(elementId).Apply(Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin), axis.Direction.Z < 0 ? -angle : angle);
    }
}
