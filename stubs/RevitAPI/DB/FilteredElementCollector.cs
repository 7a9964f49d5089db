// Stand-in for the Revit API (RevitAPI.dll): FilteredElementCollector, the element filters and
// FilteredWorksetCollector. A collector walks the document's elements (or those of one view, or a
// given id set) and keeps those that pass every filter applied to it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class FilteredElementCollector : IEnumerable<Element>, IDisposable
    {
        private readonly Document doc;
        private readonly Func<IEnumerable<Element>> source;
        private readonly List<Func<Element, bool>> filters = new List<Func<Element, bool>>();

        public FilteredElementCollector(Document document)
        {
            doc = document;
            source = () => document.Elements;
        }

        /// <summary>The elements visible in the view: those it owns and the model elements, minus those it hides.</summary>
        public FilteredElementCollector(Document document, ElementId viewId)
        {
            doc = document;
            source = () =>
            {
                var view = document.GetElement(viewId) as View;
                // Here a view's contents are judged only by owner view and by the per-element
                // hidden state, and element types and views are left out. Category visibility, the
                // crop region, the view range and view filters, which shape what Revit's view
                // collector returns, are not considered.
                return document.Elements.Where(e => !(e is ElementType) && !(e is View) &&
                    (e.OwnerViewId == viewId || e.OwnerViewId == ElementId.InvalidElementId) &&
                    (view == null || !view.IsElementHidden(e.Id)));
            };
        }

        public FilteredElementCollector(Document document, ICollection<ElementId> elementIds)
        {
            doc = document;
            // An empty id set here simply yields no elements, whereas Revit throws an
            // ArgumentException for an empty set.
            source = () => elementIds.Select(document.GetElement).Where(e => e != null);
        }

        private FilteredElementCollector Where(Func<Element, bool> f) { filters.Add(f); return this; }
        /// <summary>
        /// Two differences from Revit. With no filter applied, every element of the source passes,
        /// whereas Revit throws when a collector with no filter is enumerated or asked for elements
        /// or ids. Results are also sorted here by id value, an order Revit does not promise.
        /// </summary>
        private IEnumerable<Element> Items => source().Where(e => filters.All(f => f(e))).OrderBy(e => e.Id.Value).ToList();

        /// <summary>
        /// Any type is tested with IsInstanceOfType here. Revit throws for classes its native
        /// filter does not support, such as Room, which has to be collected through SpatialElement
        /// instead.
        /// </summary>
        public FilteredElementCollector OfClass(Type type) => Where(type.IsInstanceOfType);
        public FilteredElementCollector OfCategory(BuiltInCategory category) => Where(e => e.Category != null && e.Category.Id.Value == (long)category);
        public FilteredElementCollector OfCategoryId(ElementId categoryId) => Where(e => e.Category != null && e.Category.Id == categoryId);
        public FilteredElementCollector WhereElementIsElementType() => Where(e => e is ElementType);
        public FilteredElementCollector WhereElementIsNotElementType() => Where(e => !(e is ElementType));
        public FilteredElementCollector WherePasses(ElementFilter filter) => Where(filter.PassesElement);

        public IList<Element> ToElements() => Items.ToList();
        public ICollection<ElementId> ToElementIds() => Items.Select(e => e.Id).ToList();
        public IEnumerator<Element> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public void Dispose() { }
    }

    public abstract class ElementFilter : IDisposable
    {
        protected ElementFilter(bool inverted = false) { Inverted = inverted; }
        /// <summary>For the UI library's filters that wrap a host object.</summary>
        protected internal ElementFilter(object proxy) : this(false) { }
        public bool Inverted { get; }
        public bool PassesFilter(Element element) => PassesElement(element);
        public bool PassesFilter(Document document, ElementId elementId) => PassesElement(document.GetElement(elementId));
        internal bool PassesElement(Element e) => e != null && Passes(e) != Inverted;
        /// <summary>Whether the element passes, before inversion; filters the UI library derives pass everything.</summary>
        internal virtual bool Passes(Element e) => true;
        public void Dispose() { }
    }

    public abstract class ElementQuickFilter : ElementFilter { protected ElementQuickFilter(bool inverted) : base(inverted) { } }
    public abstract class ElementSlowFilter : ElementFilter
    {
        protected ElementSlowFilter(bool inverted) : base(inverted) { }
        /// <summary>For the UI library's filters that wrap a host object.</summary>
        protected internal ElementSlowFilter(object proxy) : base(false) { }
    }
    public abstract class ElementLogicalFilter : ElementFilter
    {
        protected readonly IList<ElementFilter> filters;
        protected ElementLogicalFilter(IList<ElementFilter> filters) { this.filters = filters; }
    }

    public class ElementCategoryFilter : ElementQuickFilter
    {
        private readonly long category;
        public ElementCategoryFilter(BuiltInCategory category) : this(category, false) { }
        public ElementCategoryFilter(BuiltInCategory category, bool inverted) : base(inverted) { this.category = (long)category; }
        public ElementCategoryFilter(ElementId categoryId) : this(categoryId, false) { }
        public ElementCategoryFilter(ElementId categoryId, bool inverted) : base(inverted) { category = categoryId.Value; }
        public ElementId CategoryId => new ElementId(category);
        internal override bool Passes(Element e) => e.Category != null && e.Category.Id.Value == category;
    }

    public class ElementMulticategoryFilter : ElementQuickFilter
    {
        private readonly HashSet<long> categories;
        public ElementMulticategoryFilter(ICollection<BuiltInCategory> categories) : this(categories, false) { }
        public ElementMulticategoryFilter(ICollection<BuiltInCategory> categories, bool inverted) : base(inverted) { this.categories = new HashSet<long>(categories.Select(c => (long)c)); }
        public ElementMulticategoryFilter(ICollection<ElementId> categoryIds) : this(categoryIds, false) { }
        public ElementMulticategoryFilter(ICollection<ElementId> categoryIds, bool inverted) : base(inverted) { categories = new HashSet<long>(categoryIds.Select(c => c.Value)); }
        internal override bool Passes(Element e) => e.Category != null && categories.Contains(e.Category.Id.Value);
    }

    public class ElementClassFilter : ElementQuickFilter
    {
        private readonly Type type;
        public ElementClassFilter(Type type) : this(type, false) { }
        public ElementClassFilter(Type type, bool inverted) : base(inverted) { this.type = type; }
        internal override bool Passes(Element e) => type.IsInstanceOfType(e);
    }

    public class ElementMulticlassFilter : ElementQuickFilter
    {
        private readonly IList<Type> types;
        public ElementMulticlassFilter(IList<Type> types) : this(types, false) { }
        public ElementMulticlassFilter(IList<Type> types, bool inverted) : base(inverted) { this.types = types; }
        internal override bool Passes(Element e) => types.Any(t => t.IsInstanceOfType(e));
    }

    public class ElementIsElementTypeFilter : ElementQuickFilter
    {
        public ElementIsElementTypeFilter() : base(false) { }
        public ElementIsElementTypeFilter(bool inverted) : base(inverted) { }
        internal override bool Passes(Element e) => e is ElementType;
    }

    public class ElementOwnerViewFilter : ElementQuickFilter
    {
        private readonly ElementId viewId;
        public ElementOwnerViewFilter(ElementId viewId) : this(viewId, false) { }
        public ElementOwnerViewFilter(ElementId viewId, bool inverted) : base(inverted) { this.viewId = viewId; }
        internal override bool Passes(Element e) => e.OwnerViewId == viewId;
    }

    public class ElementWorksetFilter : ElementQuickFilter
    {
        private readonly WorksetId worksetId;
        public ElementWorksetFilter(WorksetId worksetId) : this(worksetId, false) { }
        public ElementWorksetFilter(WorksetId worksetId, bool inverted) : base(inverted) { this.worksetId = worksetId; }
        internal override bool Passes(Element e) => e.WorksetId == worksetId;
    }

    public class ElementDesignOptionFilter : ElementQuickFilter
    {
        private readonly ElementId designOptionId;
        public ElementDesignOptionFilter(ElementId designOptionId) : this(designOptionId, false) { }
        public ElementDesignOptionFilter(ElementId designOptionId, bool inverted) : base(inverted) { this.designOptionId = designOptionId; }
        internal override bool Passes(Element e) => (e.DesignOption?.Id ?? ElementId.InvalidElementId) == designOptionId;
    }

    /// <summary>Passes elements whose bounding box lies inside the outline.</summary>
    public class BoundingBoxIsInsideFilter : ElementQuickFilter
    {
        private readonly Outline outline;
        private readonly double tolerance;
        public BoundingBoxIsInsideFilter(Outline outline) : this(outline, 0.0, false) { }
        public BoundingBoxIsInsideFilter(Outline outline, bool inverted) : this(outline, 0.0, inverted) { }
        public BoundingBoxIsInsideFilter(Outline outline, double tolerance) : this(outline, tolerance, false) { }
        public BoundingBoxIsInsideFilter(Outline outline, double tolerance, bool inverted) : base(inverted) { this.outline = outline; this.tolerance = tolerance; }
        internal override bool Passes(Element e)
        {
            var bb = e.get_BoundingBox(null);
            return bb != null && outline.Contains(bb.Min, tolerance) && outline.Contains(bb.Max, tolerance);
        }
    }

    public class BoundingBoxIntersectsFilter : ElementQuickFilter
    {
        private readonly Outline outline;
        private readonly double tolerance;
        public BoundingBoxIntersectsFilter(Outline outline) : this(outline, 0.0, false) { }
        public BoundingBoxIntersectsFilter(Outline outline, bool inverted) : this(outline, 0.0, inverted) { }
        public BoundingBoxIntersectsFilter(Outline outline, double tolerance) : this(outline, tolerance, false) { }
        public BoundingBoxIntersectsFilter(Outline outline, double tolerance, bool inverted) : base(inverted) { this.outline = outline; this.tolerance = tolerance; }
        internal override bool Passes(Element e)
        {
            var bb = e.get_BoundingBox(null);
            return bb != null && outline.Intersects(new Outline(bb.Min, bb.Max), tolerance);
        }
    }

    public class FamilyInstanceFilter : ElementSlowFilter
    {
        private readonly ElementId symbolId;
        public FamilyInstanceFilter(Document document, ElementId familySymbolId) : base(false) { symbolId = familySymbolId; }
        internal override bool Passes(Element e) => e is FamilyInstance fi && fi.GetTypeId() == symbolId;
    }

    public class LogicalOrFilter : ElementLogicalFilter
    {
        public LogicalOrFilter(IList<ElementFilter> filters) : base(filters) { }
        public LogicalOrFilter(ElementFilter filter1, ElementFilter filter2) : base(new List<ElementFilter> { filter1, filter2 }) { }
        internal override bool Passes(Element e) => filters.Any(f => f.PassesElement(e));
    }

    public class LogicalAndFilter : ElementLogicalFilter
    {
        public LogicalAndFilter(IList<ElementFilter> filters) : base(filters) { }
        public LogicalAndFilter(ElementFilter filter1, ElementFilter filter2) : base(new List<ElementFilter> { filter1, filter2 }) { }
        internal override bool Passes(Element e) => filters.All(f => f.PassesElement(e));
    }

    public class ElementParameterFilter : ElementSlowFilter
    {
        private readonly IList<FilterRule> rules;
        public ElementParameterFilter(FilterRule rule) : this(new List<FilterRule> { rule }, false) { }
        public ElementParameterFilter(FilterRule rule, bool inverted) : this(new List<FilterRule> { rule }, inverted) { }
        public ElementParameterFilter(IList<FilterRule> rules) : this(rules, false) { }
        public ElementParameterFilter(IList<FilterRule> rules, bool inverted) : base(inverted) { this.rules = rules; }
        internal override bool Passes(Element e) => rules.All(r => r.ElementPasses(e));
    }

    public abstract class FilterRule : IDisposable
    {
        internal abstract bool ElementPasses(Element e);
        public void Dispose() { }
    }

    public class ParameterValueProvider : IDisposable
    {
        public ParameterValueProvider(ElementId parameter) { Parameter = parameter; }
        public ElementId Parameter { get; }
        internal Parameter Find(Element e) => e.GetParameterFromId(Parameter);
        public void Dispose() { }
    }

    public abstract class FilterNumericRuleEvaluator : IDisposable
    {
        internal abstract bool Evaluate(int comparison);
        public void Dispose() { }
    }
    public class FilterNumericEquals : FilterNumericRuleEvaluator { internal override bool Evaluate(int c) => c == 0; }
    public class FilterNumericGreater : FilterNumericRuleEvaluator { internal override bool Evaluate(int c) => c > 0; }

    public class FilterElementIdRule : FilterRule
    {
        private readonly ParameterValueProvider provider;
        private readonly FilterNumericRuleEvaluator evaluator;
        private readonly ElementId value;
        public FilterElementIdRule(ParameterValueProvider valueProvider, FilterNumericRuleEvaluator evaluator, ElementId ruleValue)
        {
            provider = valueProvider; this.evaluator = evaluator; value = ruleValue;
        }
        internal override bool ElementPasses(Element e)
        {
            var p = provider.Find(e);
            return p != null && p.StorageType == StorageType.ElementId && evaluator.Evaluate(p.AsElementId().CompareTo(value));
        }
    }

    public class FilterIntegerRule : FilterRule
    {
        private readonly ParameterValueProvider provider;
        private readonly FilterNumericRuleEvaluator evaluator;
        private readonly int value;
        public FilterIntegerRule(ParameterValueProvider valueProvider, FilterNumericRuleEvaluator evaluator, int ruleValue)
        {
            provider = valueProvider; this.evaluator = evaluator; value = ruleValue;
        }
        internal override bool ElementPasses(Element e)
        {
            var p = provider.Find(e);
            return p != null && p.StorageType == StorageType.Integer && evaluator.Evaluate(p.AsInteger().CompareTo(value));
        }
    }

    public class FilteredWorksetCollector : IEnumerable<Workset>
    {
        private readonly Document doc;
        private readonly List<WorksetFilter> filters = new List<WorksetFilter>();
        public FilteredWorksetCollector(Document document) { doc = document; }
        public FilteredWorksetCollector WherePasses(WorksetFilter filter) { filters.Add(filter); return this; }
        private IEnumerable<Workset> Items => doc.GetWorksetTable().All.Where(w => filters.All(f => f.Passes(w)));
        public IList<Workset> ToWorksets() => Items.ToList();
        public FilteredWorksetIterator GetWorksetIterator() => new FilteredWorksetIterator(Items.ToList());
        public IEnumerator<Workset> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class FilteredWorksetIterator : IEnumerator<Workset>
    {
        private readonly List<Workset> items;
        private int index = -1;
        internal FilteredWorksetIterator(List<Workset> items) { this.items = items; }
        public Workset Current => items[index];
        object IEnumerator.Current => Current;
        public bool MoveNext() => ++index < items.Count;
        public void Reset() { index = -1; }
        public void Dispose() { }
    }

    public abstract class WorksetFilter { internal abstract bool Passes(Workset w); }

    public class WorksetKindFilter : WorksetFilter
    {
        private readonly WorksetKind kind;
        private readonly bool inverted;
        public WorksetKindFilter(WorksetKind kind) : this(kind, false) { }
        public WorksetKindFilter(WorksetKind kind, bool inverted) { this.kind = kind; this.inverted = inverted; }
        internal override bool Passes(Workset w) => (w.Kind == kind) != inverted;
    }
}
