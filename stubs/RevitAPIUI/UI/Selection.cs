// Stand-in for the Revit UI API (RevitAPIUI.dll): Autodesk.Revit.UI.Selection. The selection of a
// document is kept as a set of element ids, shared by every UIDocument made for it. A Pick call takes
// the user's next pick that the host queued (UIApplication.QueuePicks), keeping only what the call's
// filter allows; with none queued, or a pick the filter refuses, it acts as if the user cancelled
// (Autodesk.Revit.Exceptions.OperationCanceledException), as Revit does on Esc.
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI.Selection
{
    public enum ObjectType { Nothing = 0, Element = 1, PointOnElement = 2, Edge = 3, Face = 4, LinkedElement = 5, Subelement = 6 }

    public enum ObjectSnapTypes { None = 0, Endpoints = 1, Midpoints = 2, Nearest = 4, WorkPlaneGrid = 8, Intersections = 16, Centers = 32, Perpendicular = 64, Tangents = 128, Quadrants = 256, Points = 512, CenterMarks = 1024 }

    public interface ISelectionFilter
    {
        bool AllowElement(Element elem);
        bool AllowReference(Reference reference, XYZ position);
    }

    public class Selection
    {
        // The selection belongs to the document: every UIDocument made for it sees the same one.
        private static readonly System.Runtime.CompilerServices.ConditionalWeakTable<Document, List<ElementId>> selections =
            new System.Runtime.CompilerServices.ConditionalWeakTable<Document, List<ElementId>>();
        private readonly UIDocument owner;
        private List<ElementId> ids = new List<ElementId>();

        internal Selection(UIDocument owner)
        {
            this.owner = owner;
            if (owner?.Document != null) ids = selections.GetValue(owner.Document, _ => new List<ElementId>());
        }
        /// <summary>Made by 010's converters from a host proxy; no document behind it here.</summary>
        internal Selection(object proxy) : this(proxy as UIDocument) { }

        public ICollection<ElementId> GetElementIds() => ids.Where(id => owner.Document.GetElement(id) != null).ToList();
        public void SetElementIds(ICollection<ElementId> elementIds)
        {
            var copy = elementIds.ToList();
            ids.Clear();
            ids.AddRange(copy);
        }

        private static T Cancelled<T>() => throw new Autodesk.Revit.Exceptions.OperationCanceledException();
        private static object NextPick() => UIHost.Picks.Count > 0 ? UIHost.Picks.Dequeue() : Cancelled<object>();
        private static bool Allowed(Element e, ISelectionFilter filter) => e != null && (filter == null || filter.AllowElement(e));

        public Reference PickObject(ObjectType objectType) => PickObject(objectType, null, null);
        public Reference PickObject(ObjectType objectType, string statusPrompt) => PickObject(objectType, null, statusPrompt);
        public Reference PickObject(ObjectType objectType, ISelectionFilter selectionFilter) => PickObject(objectType, selectionFilter, null);
        public Reference PickObject(ObjectType objectType, ISelectionFilter selectionFilter, string statusPrompt) =>
            NextPick() is Element e && Allowed(e, selectionFilter) ? new Reference(e) : Cancelled<Reference>();
        public IList<Reference> PickObjects(ObjectType objectType) => PickObjects(objectType, null, null, null);
        public IList<Reference> PickObjects(ObjectType objectType, string statusPrompt) => PickObjects(objectType, null, statusPrompt, null);
        public IList<Reference> PickObjects(ObjectType objectType, ISelectionFilter selectionFilter) => PickObjects(objectType, selectionFilter, null, null);
        public IList<Reference> PickObjects(ObjectType objectType, ISelectionFilter selectionFilter, string statusPrompt) => PickObjects(objectType, selectionFilter, statusPrompt, null);
        public IList<Reference> PickObjects(ObjectType objectType, ISelectionFilter selectionFilter, string statusPrompt, IList<Reference> pPreSelected) =>
            PickElementsByRectangle(selectionFilter, statusPrompt).Select(e => new Reference(e)).ToList();
        public IList<Element> PickElementsByRectangle() => PickElementsByRectangle(null, null);
        public IList<Element> PickElementsByRectangle(ISelectionFilter selectionFilter, string statusPrompt) =>
            NextPick() is IEnumerable<Element> picked ? picked.Where(e => Allowed(e, selectionFilter)).ToList() : Cancelled<IList<Element>>();
        public XYZ PickPoint() => PickPoint(null);
        public XYZ PickPoint(string statusPrompt) => NextPick() as XYZ ?? Cancelled<XYZ>();
        public XYZ PickPoint(ObjectSnapTypes snapSettings, string statusPrompt) => PickPoint(statusPrompt);
    }
}
