// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// element filters and FilteredElementCollector. A collector walks the document's elements in id
// order and keeps those that pass every filter applied to it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public abstract partial class ElementFilter
    {
        internal abstract bool Passes(Element element);
        public bool PassesFilter(Element element) => Passes(element);
        public bool PassesFilter(Document document, ElementId elementId) => document.GetElement(elementId) is Element e && Passes(e);
    }
    public abstract partial class ElementQuickFilter : ElementFilter { }
    public abstract partial class ElementSlowFilter : ElementFilter { }
    public abstract partial class ElementLogicalFilter : ElementFilter
    {
        internal readonly List<ElementFilter> filters;
        internal ElementLogicalFilter(IEnumerable<ElementFilter> filters) { this.filters = filters.ToList(); }
    }

    public partial class ElementClassFilter : ElementQuickFilter
    {
        readonly Type type; readonly bool inverted;
        public ElementClassFilter(Type type) : this(type, false) { }
        public ElementClassFilter(Type type, bool inverted) { this.type = type; this.inverted = inverted; }
        internal override bool Passes(Element e) => type.IsInstanceOfType(e) != inverted;
    }

    public partial class ElementCategoryFilter : ElementQuickFilter
    {
        readonly ElementId category; readonly bool inverted;
        public ElementCategoryFilter(BuiltInCategory category) : this(new ElementId(category), false) { }
        public ElementCategoryFilter(BuiltInCategory category, bool inverted) : this(new ElementId(category), inverted) { }
        public ElementCategoryFilter(ElementId categoryId) : this(categoryId, false) { }
        public ElementCategoryFilter(ElementId categoryId, bool inverted) { category = categoryId; this.inverted = inverted; }
        internal override bool Passes(Element e) => (e.categoryId == category) != inverted;
    }

    public partial class ElementMulticategoryFilter : ElementQuickFilter
    {
        readonly HashSet<int> categories;
        public ElementMulticategoryFilter(ICollection<BuiltInCategory> categories) { this.categories = new HashSet<int>(categories.Select(c => (int)c)); }
        internal override bool Passes(Element e) => e.categoryId != null && categories.Contains(e.categoryId.IntegerValue);
    }

    public partial class ElementIsElementTypeFilter : ElementQuickFilter
    {
        readonly bool inverted;
        public ElementIsElementTypeFilter() : this(false) { }
        public ElementIsElementTypeFilter(bool inverted) { this.inverted = inverted; }
        internal override bool Passes(Element e) => e is ElementType != inverted;
    }

    public partial class ElementLevelFilter : ElementQuickFilter
    {
        readonly ElementId level;
        public ElementLevelFilter(ElementId levelId) { level = levelId; }
        internal override bool Passes(Element e) => e.levelId == level;
    }

    public partial class ExclusionFilter : ElementQuickFilter
    {
        readonly HashSet<ElementId> ids;
        public ExclusionFilter(ICollection<ElementId> idsToExclude) { ids = new HashSet<ElementId>(idsToExclude); }
        internal override bool Passes(Element e) => !ids.Contains(e.Id);
    }

    public partial class ExtensibleStorageFilter : ElementQuickFilter
    {
        readonly Guid schema;
        public ExtensibleStorageFilter(Guid schemaGuid) { schema = schemaGuid; }
        internal override bool Passes(Element e) => e.entities.Any(x => x.SchemaGUID == schema);
    }

    public partial class BoundingBoxIntersectsFilter : ElementQuickFilter
    {
        readonly Outline outline; readonly double tolerance; readonly bool inverted;
        public BoundingBoxIntersectsFilter(Outline outline) : this(outline, 0, false) { }
        public BoundingBoxIntersectsFilter(Outline outline, bool inverted) : this(outline, 0, inverted) { }
        public BoundingBoxIntersectsFilter(Outline outline, double tolerance) : this(outline, tolerance, false) { }
        public BoundingBoxIntersectsFilter(Outline outline, double tolerance, bool inverted) { this.outline = outline; this.tolerance = tolerance; this.inverted = inverted; }
        internal override bool Passes(Element e) => e.GetBox(out var a, out var b) && new Outline(a, b).Intersects(outline, tolerance) != inverted;
    }

    public partial class BoundingBoxIsInsideFilter : ElementQuickFilter
    {
        readonly Outline outline; readonly bool inverted;
        public BoundingBoxIsInsideFilter(Outline outline) : this(outline, false) { }
        public BoundingBoxIsInsideFilter(Outline outline, bool inverted) { this.outline = outline; this.inverted = inverted; }
        internal override bool Passes(Element e) => e.GetBox(out var a, out var b) && (outline.Contains(a, 0) && outline.Contains(b, 0)) != inverted;
    }

    public partial class BoundingBoxContainsPointFilter : ElementQuickFilter
    {
        readonly XYZ point; readonly bool inverted;
        public BoundingBoxContainsPointFilter(XYZ point) : this(point, false) { }
        public BoundingBoxContainsPointFilter(XYZ point, bool inverted) { this.point = point; this.inverted = inverted; }
        internal override bool Passes(Element e) => e.GetBox(out var a, out var b) && new Outline(a, b).Contains(point, 0) != inverted;
    }

    // Solids intersect when their overlap has a volume; an element does not intersect itself.
    public partial class ElementIntersectsSolidFilter : ElementSlowFilter
    {
        readonly Solid solid; readonly bool inverted;
        public ElementIntersectsSolidFilter(Solid solid) : this(solid, false) { }
        public ElementIntersectsSolidFilter(Solid solid, bool inverted) { this.solid = solid; this.inverted = inverted; }
        internal override bool Passes(Element e) => Intersects(e, solid) != inverted;
        internal static bool Intersects(Element e, Solid solid) =>
            e.get_Geometry(new Options())?.OfType<Solid>().Any(s => s.Intersect(solid).Volume > 1e-9) == true;
    }

    public partial class ElementIntersectsElementFilter : ElementSlowFilter
    {
        readonly Element element; readonly bool inverted;
        public ElementIntersectsElementFilter(Element element) : this(element, false) { }
        public ElementIntersectsElementFilter(Element element, bool inverted) { this.element = element; this.inverted = inverted; }
        internal override bool Passes(Element e) =>
            e.Id != element.Id && (element.get_Geometry(new Options())?.OfType<Solid>().Any(s => ElementIntersectsSolidFilter.Intersects(e, s)) == true) != inverted;
    }

    public partial class LogicalOrFilter : ElementLogicalFilter
    {
        public LogicalOrFilter(IList<ElementFilter> filters) : base(filters) { }
        public LogicalOrFilter(ElementFilter filter1, ElementFilter filter2) : base(new[] { filter1, filter2 }) { }
        internal override bool Passes(Element e) => filters.Any(f => f.Passes(e));
    }

    public partial class LogicalAndFilter : ElementLogicalFilter
    {
        public LogicalAndFilter(IList<ElementFilter> filters) : base(filters) { }
        public LogicalAndFilter(ElementFilter filter1, ElementFilter filter2) : base(new[] { filter1, filter2 }) { }
        internal override bool Passes(Element e) => filters.All(f => f.Passes(e));
    }

    class PredicateFilter : ElementFilter
    {
        readonly Func<Element, bool> test;
        internal PredicateFilter(Func<Element, bool> test) { this.test = test; }
        internal override bool Passes(Element e) => test(e);
    }

    public partial class FilteredElementCollector : IEnumerable<Element>
    {
        readonly Document doc;
        readonly Func<Element, bool> scope;
        readonly List<ElementFilter> filters = new List<ElementFilter>();

        public FilteredElementCollector(Document document) { doc = document; scope = e => true; }
        public FilteredElementCollector(Document document, ICollection<ElementId> elementIds)
        {
            doc = document;
            var ids = new HashSet<ElementId>(elementIds);
            scope = e => ids.Contains(e.Id);
        }
        // The model elements a view shows: no types, views or non-graphic elements, and of the
        // view-specific ones only those owned by this view.
        public FilteredElementCollector(Document document, ElementId viewId)
        {
            doc = document;
            if (!(document.GetElement(viewId) is View)) throw new Autodesk.Revit.Exceptions.ArgumentException("viewId is not a view.");
            scope = e => e.categoryId != null && !(e is ElementType) && !(e is View) && !(e is Family) && !(e is Material)
                && !(e is ProjectInfo) && (e.ownerViewId.IntegerValue == -1 || e.ownerViewId == viewId);
        }

        public FilteredElementCollector WherePasses(ElementFilter filter) { filters.Add(filter); return this; }
        public FilteredElementCollector OfClass(Type type) => WherePasses(new ElementClassFilter(type));
        public FilteredElementCollector OfCategory(BuiltInCategory category) => WherePasses(new ElementCategoryFilter(category));
        public FilteredElementCollector OfCategoryId(ElementId categoryId) => WherePasses(new ElementCategoryFilter(categoryId));
        public FilteredElementCollector WhereElementIsElementType() => WherePasses(new ElementIsElementTypeFilter());
        public FilteredElementCollector WhereElementIsNotElementType() => WherePasses(new ElementIsElementTypeFilter(true));
        public FilteredElementCollector WhereElementIsViewIndependent() => WherePasses(new PredicateFilter(e => e.ownerViewId.IntegerValue == -1));
        public FilteredElementCollector Excluding(ICollection<ElementId> idsToExclude) => WherePasses(new ExclusionFilter(idsToExclude));

        IEnumerable<Element> Items() => doc.elements.Values.ToList().Where(e => scope(e) && filters.All(f => f.Passes(e)));
        public IList<Element> ToElements() => Items().ToList();
        public ICollection<ElementId> ToElementIds() => Items().Select(e => e.Id).ToList();
        public Element FirstElement() => Items().FirstOrDefault();
        public ElementId FirstElementId() => FirstElement()?.Id ?? ElementId.InvalidElementId;
        public int GetElementCount() => Items().Count();
        public IEnumerator<Element> GetEnumerator() => Items().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
