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
    }

    public partial class ElementClassFilter : ElementFilter
    {
        readonly Type type;
        public ElementClassFilter(Type type) { this.type = type; }
        internal override bool Passes(Element e) => type.IsInstanceOfType(e);
    }

    public partial class ElementCategoryFilter : ElementFilter
    {
        readonly ElementId category;
        public ElementCategoryFilter(ElementId categoryId) { category = categoryId; }
        internal override bool Passes(Element e) => e.categoryId == category;
    }

    public partial class ElementIsElementTypeFilter : ElementFilter
    {
        readonly bool inverted;
        public ElementIsElementTypeFilter(bool inverted) { this.inverted = inverted; }
        internal override bool Passes(Element e) => e is ElementType != inverted;
    }

    public partial class BoundingBoxIntersectsFilter : ElementFilter
    {
        readonly Outline outline;
        public BoundingBoxIntersectsFilter(Outline outline) { this.outline = outline; }
        internal override bool Passes(Element e) => e.GetBox(out var a, out var b) && new Outline(a, b).Intersects(outline, 0);
    }

    // Solids intersect when their overlap has a volume; an element does not intersect itself.
    public partial class ElementIntersectsElementFilter : ElementFilter
    {
        readonly Element element;
        public ElementIntersectsElementFilter(Element element) { this.element = element; }
        /// <summary>
        /// Both solids come from get_Geometry, which in this stub is one box per element, so two
        /// elements pass when their bounding boxes overlap with some volume. Revit tests the
        /// elements' real solid geometry instead.
        /// </summary>
        internal override bool Passes(Element e) => e.Id != element.Id && Solids(element).Any(s => Solids(e).Any(o => o.Intersect(s).Volume > 1e-9));
        static IEnumerable<Solid> Solids(Element e) => e.get_Geometry(new Options())?.OfType<Solid>() ?? Enumerable.Empty<Solid>();
    }

    public partial class LogicalOrFilter : ElementFilter
    {
        readonly List<ElementFilter> filters;
        public LogicalOrFilter(IList<ElementFilter> filters) { this.filters = filters.ToList(); }
        internal override bool Passes(Element e) => filters.Any(f => f.Passes(e));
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
        // The model elements a view shows: no types, views or non-graphic elements, and of the
        // view-specific ones only those owned by this view.
        public FilteredElementCollector(Document document, ElementId viewId)
        {
            doc = document;
            if (!(document.GetElement(viewId) is View)) throw new ArgumentException("viewId is not a view.");
            // Visibility here depends only on the element's kind and its owner view. Unlike
            // Revit's view collector, no crop region, view range, hidden category or hidden
            // element takes an element out.
            scope = e => e.categoryId != null && !(e is ElementType) && !(e is View) && !(e is Family) && !(e is Material)
                && !(e is ProjectInfo) && (e.ownerViewId.IntegerValue == -1 || e.ownerViewId == viewId);
        }

        public FilteredElementCollector WherePasses(ElementFilter filter) { filters.Add(filter); return this; }
        public FilteredElementCollector OfClass(Type type) => WherePasses(new ElementClassFilter(type));
        public FilteredElementCollector OfCategory(BuiltInCategory category) => WherePasses(new ElementCategoryFilter(new ElementId(category)));
        public FilteredElementCollector OfCategoryId(ElementId categoryId) => WherePasses(new ElementCategoryFilter(categoryId));
        public FilteredElementCollector WhereElementIsElementType() => WherePasses(new ElementIsElementTypeFilter(false));
        public FilteredElementCollector WhereElementIsNotElementType() => WherePasses(new ElementIsElementTypeFilter(true));
        public FilteredElementCollector WhereElementIsViewIndependent() => WherePasses(new PredicateFilter(e => e.ownerViewId.IntegerValue == -1));

        /// <summary>
        /// A collector with no filters applied yields every element in scope here. Revit throws
        /// instead, since its collector must have at least one filter before it is enumerated.
        /// </summary>
        IEnumerable<Element> Items() => doc.elements.Values.ToList().Where(e => scope(e) && filters.All(f => f.Passes(e)));
        public IList<Element> ToElements() => Items().ToList();
        public ICollection<ElementId> ToElementIds() => Items().Select(e => e.Id).ToList();
        public IEnumerator<Element> GetEnumerator() => Items().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
