// Stand-in for the Revit API (RevitAPI.dll): views, sheets, viewports and view sets. Views keep
// their name, type, crop box, template, hidden elements and graphic overrides; the static Create
// calls add a new view or viewport to the document.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class View : Element
    {
        private HashSet<ElementId> hidden = new HashSet<ElementId>();
        private Dictionary<ElementId, OverrideGraphicSettings> overrides = new Dictionary<ElementId, OverrideGraphicSettings>();

        /// <summary>
        /// No check is made that the view can be duplicated with the option, unlike the Revit API,
        /// which throws in that case.
        /// </summary>
        public View()
        {
            AddParameter("View Name", StorageType.String, "", BuiltInParameter.VIEW_NAME);
            AddParameter("View Type", StorageType.String, ViewType.ToString(), (BuiltInParameter)(-1012106), true);
            // The number of the sheet the view is placed on (set when a viewport places it); none until then.
            AddParameter("Referencing Sheet", StorageType.String, null, BuiltInParameter.VIEW_REFERENCING_SHEET, true);
        }

        public override string Name
        {
            get => base.Name;
            set { base.Name = value; get_Parameter(BuiltInParameter.VIEW_NAME)?.SetRaw(value); }
        }
        private ViewType viewType = ViewType.FloorPlan;
        /// <summary>The view's type; its read-only View Type parameter (VIEW_TYPE) shows it.</summary>
        public ViewType ViewType
        {
            get => viewType;
            set { viewType = value; get_Parameter((BuiltInParameter)(-1012106))?.SetRaw(value.ToString()); }
        }
        public bool IsTemplate { get; set; }
        public string Title => $"{ViewType}: {Name}";
        public int Scale { get; set; } = 96;
        public XYZ Origin { get; set; } = XYZ.Zero;
        public XYZ ViewDirection { get; set; } = XYZ.BasisZ;
        public XYZ RightDirection { get; set; } = XYZ.BasisX;
        public XYZ UpDirection { get; set; } = XYZ.BasisY;
        public BoundingBoxXYZ CropBox { get; set; } = new BoundingBoxXYZ();
        public bool CropBoxActive { get; set; }
        public bool CropBoxVisible { get; set; }
        public SketchPlane SketchPlane { get; set; }
        public ElementId ViewTemplateId { get; set; } = ElementId.InvalidElementId;
        public BoundingBoxUV Outline { get; set; } = new BoundingBoxUV(0, 0, 1, 1);
        public ViewDetailLevel DetailLevel { get; set; } = ViewDetailLevel.Medium;
        public DisplayStyle DisplayStyle { get; set; } = DisplayStyle.Wireframe;
        public ElementId PrimaryViewId { get; internal set; } = ElementId.InvalidElementId;

        public ICollection<ElementId> GetDependentViewIds() =>
            Document.Elements.OfType<View>().Where(v => v.PrimaryViewId == Id).Select(v => v.Id).ToList();
        public bool AreGraphicsOverridesAllowed() => !IsTemplate || true;

        public void HideElements(ICollection<ElementId> elementIdSet) { foreach (var id in elementIdSet) hidden.Add(id); }
        public void UnhideElements(ICollection<ElementId> elementIdSet) { foreach (var id in elementIdSet) hidden.Remove(id); }
        internal bool IsElementHidden(ElementId id) => hidden.Contains(id);

        public void SetElementOverrides(ElementId elementId, OverrideGraphicSettings overrideGraphicSettings) { overrides[elementId] = overrideGraphicSettings; }
        public OverrideGraphicSettings GetElementOverrides(ElementId elementId) => overrides.TryGetValue(elementId, out var o) ? o : new OverrideGraphicSettings();


        /// <summary>Copies the view (parameters included) under a new name; a dependent copy keeps this view as its primary.</summary>
        public ElementId Duplicate(ViewDuplicateOption duplicateOption)
        {
            var copy = (View)CloneElement();
            copy.CropBox = CropBox.Copy();
            copy.hidden = new HashSet<ElementId>(hidden);
            copy.overrides = new Dictionary<ElementId, OverrideGraphicSettings>(overrides);
            copy.PrimaryViewId = ElementId.InvalidElementId;
            Document.AddElement(copy);
            string baseName = duplicateOption == ViewDuplicateOption.AsDependent ? Name + " - Dependent " : Name + " Copy ";
            int n = 1;
            var names = new HashSet<string>(Document.Elements.OfType<View>().Select(v => v.Name));
            while (names.Contains(baseName + n)) n++;
            copy.Name = baseName + n;
            if (duplicateOption == ViewDuplicateOption.AsDependent) copy.PrimaryViewId = Id;
            if (duplicateOption == ViewDuplicateOption.WithDetailing)
                foreach (var e in Document.Elements.Where(e => e.OwnerViewId == Id && !(e is View)).ToList())
                {
                    var ec = e.CloneElement();
                    ec.OwnerViewId = copy.Id;
                    Document.AddElement(ec);
                }
            return copy.Id;
        }

    }

    public class ViewPlan : View
    {
        private readonly Dictionary<PlanViewPlane, (ElementId level, double offset)> range = new Dictionary<PlanViewPlane, (ElementId, double)>();
        public Level GenLevel { get; set; }
        public ElementId AreaSchemeId { get; internal set; } = ElementId.InvalidElementId;

        public PlanViewRange GetViewRange()
        {
            var r = new PlanViewRange();
            foreach (var kv in range) { r.SetLevelId(kv.Key, kv.Value.level); r.SetOffset(kv.Key, kv.Value.offset); }
            return r;
        }
        public void SetViewRange(PlanViewRange newViewRange)
        {
            foreach (PlanViewPlane p in Enum.GetValues(typeof(PlanViewPlane)))
                range[p] = (newViewRange.GetLevelId(p), newViewRange.GetOffset(p));
        }

        /// <summary>
        /// Any ids are accepted here, and a missing level only falls back to the name "Plan",
        /// unlike Revit, which throws for an id that is not a level or a plan view family type.
        /// </summary>
        public static ViewPlan Create(Document document, ElementId viewFamilyTypeId, ElementId levelId)
        {
            var level = document.GetElement(levelId) as Level;
            var type = document.GetElement(viewFamilyTypeId) as ViewFamilyType;
            var vp = document.AddElement(new ViewPlan { GenLevel = level, LevelId = levelId, TypeId = viewFamilyTypeId, ViewType = type?.ViewType ?? ViewType.FloorPlan }, BuiltInCategory.OST_Views);
            vp.Name = level?.Name ?? "Plan";
            return vp;
        }
        public static ViewPlan CreateAreaPlan(Document document, ElementId areaSchemeId, ElementId levelId)
        {
            var level = document.GetElement(levelId) as Level;
            var vp = document.AddElement(new ViewPlan { GenLevel = level, LevelId = levelId, AreaSchemeId = areaSchemeId, ViewType = ViewType.AreaPlan }, BuiltInCategory.OST_Views);
            vp.Name = level?.Name ?? "Area Plan";
            return vp;
        }
    }

    public class PlanViewRange
    {
        private readonly Dictionary<PlanViewPlane, ElementId> levels = new Dictionary<PlanViewPlane, ElementId>();
        private readonly Dictionary<PlanViewPlane, double> offsets = new Dictionary<PlanViewPlane, double>();
        public static ElementId Current => new ElementId(-2L);
        public ElementId GetLevelId(PlanViewPlane planViewPlane) => levels.TryGetValue(planViewPlane, out var id) ? id : ElementId.InvalidElementId;
        public void SetLevelId(PlanViewPlane planViewPlane, ElementId levelId) { levels[planViewPlane] = levelId; }
        public double GetOffset(PlanViewPlane planViewPlane) => offsets.TryGetValue(planViewPlane, out var o) ? o : 0.0;
        public void SetOffset(PlanViewPlane planViewPlane, double offset) { offsets[planViewPlane] = offset; }
    }

    public class ViewSection : View
    {
        public ViewSection() { ViewType = ViewType.Section; }
    }

    public class View3D : View
    {
        public View3D() { ViewType = ViewType.ThreeD; }
    }

    public class ViewDrafting : View
    {
        public ViewDrafting() { ViewType = ViewType.DraftingView; }
        /// <summary>
        /// Every drafting view made here is named "Drafting 1", unlike Revit, where view names are
        /// kept unique.
        /// </summary>
        public static ViewDrafting Create(Document document, ElementId viewFamilyTypeId) =>
            document.AddElement(new ViewDrafting { TypeId = viewFamilyTypeId, Name = "Drafting 1" }, BuiltInCategory.OST_Views);
    }

    public class ViewSchedule : View
    {
        public ViewSchedule() { ViewType = ViewType.Schedule; }
        public ScheduleDefinition Definition { get; } = new ScheduleDefinition();
    }

    public class ScheduleDefinition
    {
        public ElementId CategoryId { get; set; } = ElementId.InvalidElementId;
        public bool IncludeLinkedFiles { get; set; }
        /// <summary>
        /// This always gives true, unlike Revit, where the answer depends on the schedule's
        /// category.
        /// </summary>
        public bool CanIncludeLinkedFiles() => true;
    }

    public class ViewSheet : View
    {
        public ViewSheet() { ViewType = ViewType.DrawingSheet; AddParameter("Sheet Number", StorageType.String, "", BuiltInParameter.SHEET_NUMBER); }
        public string SheetNumber
        {
            get => get_Parameter(BuiltInParameter.SHEET_NUMBER).AsString();
            set => get_Parameter(BuiltInParameter.SHEET_NUMBER).SetRaw(value);
        }

        public ISet<ElementId> GetAllPlacedViews() => new HashSet<ElementId>(Viewports.Select(v => v.ViewId));
        public ICollection<ElementId> GetAllViewports() => Viewports.Select(v => v.Id).ToList();
        private IEnumerable<Viewport> Viewports => Document.Elements.OfType<Viewport>().Where(v => v.SheetId == Id);

        public static ViewSheet Create(Document document, ElementId titleBlockTypeId)
        {
            var n = document.Elements.OfType<ViewSheet>().Count() + 1;
            var s = document.AddElement(new ViewSheet(), BuiltInCategory.OST_Sheets);
            s.Name = "Unnamed"; s.SheetNumber = "A" + n;
            if (titleBlockTypeId != null && titleBlockTypeId != ElementId.InvalidElementId)
                document.AddElement(new FamilyInstance { TypeId = titleBlockTypeId, OwnerViewId = s.Id, BoundingBox = document.GetElement(titleBlockTypeId)?.BoundingBox?.Copy() }, BuiltInCategory.OST_TitleBlocks);
            return s;
        }
    }

    public class Viewport : Element
    {
        public ElementId ViewId { get; internal set; }
        public ElementId SheetId { get; internal set; }
        public XYZ BoxCenter { get; private set; } = XYZ.Zero;
        public XYZ LabelOffset { get; set; } = XYZ.Zero;
        public double LabelLineLength { get; set; }
        public ViewportRotation Rotation { get; set; }

        public XYZ GetBoxCenter() => BoxCenter;
        public void SetBoxCenter(XYZ newCenterPoint) { BoxCenter = newCenterPoint; }
        public Outline GetBoxOutline()
        {
            var v = Document.GetElement(ViewId) as View;
            var o = v?.Outline ?? new BoundingBoxUV(0, 0, 1, 1);
            double w = (o.Max.U - o.Min.U) / 2, h = (o.Max.V - o.Min.V) / 2;
            return new Outline(new XYZ(BoxCenter.X - w, BoxCenter.Y - h, 0), new XYZ(BoxCenter.X + w, BoxCenter.Y + h, 0));
        }
        public Outline GetLabelOutline()
        {
            var b = GetBoxOutline();
            return new Outline(b.MinimumPoint + LabelOffset, new XYZ(b.MinimumPoint.X + LabelOffset.X + LabelLineLength, b.MinimumPoint.Y + LabelOffset.Y, 0));
        }
        /// <summary>Its box on the sheet, title included.</summary>
        public override BoundingBoxXYZ get_BoundingBox(View view)
        {
            Outline b = GetBoxOutline(), l = GetLabelOutline();
            return new BoundingBoxXYZ { Min = new XYZ(Math.Min(b.MinimumPoint.X, l.MinimumPoint.X), Math.Min(b.MinimumPoint.Y, l.MinimumPoint.Y), 0), Max = new XYZ(Math.Max(b.MaximumPoint.X, l.MaximumPoint.X), Math.Max(b.MaximumPoint.Y, l.MaximumPoint.Y), 0) };
        }

        /// <summary>
        /// A view already on any sheet is refused here, legends included, unlike Revit, which
        /// allows a legend on many sheets. A schedule is accepted here, whereas Revit places
        /// schedules with ScheduleSheetInstance and not with a viewport.
        /// </summary>
        public static bool CanAddViewToSheet(Document document, ElementId viewSheetId, ElementId viewId) =>
            document.GetElement(viewSheetId) is ViewSheet && document.GetElement(viewId) is View v && !(v is ViewSheet) && !v.IsTemplate &&
            !document.Elements.OfType<Viewport>().Any(p => p.ViewId == viewId);

        /// <summary>The viewport carries its sheet's number and a detail number, the next on that sheet.</summary>
        public static Viewport Create(Document document, ElementId viewSheetId, ElementId viewId, XYZ point)
        {
            if (!CanAddViewToSheet(document, viewSheetId, viewId)) throw new Autodesk.Revit.Exceptions.ArgumentException("The view cannot be added to the sheet.");
            var vp = document.AddElement(new Viewport { ViewId = viewId, SheetId = viewSheetId, OwnerViewId = viewSheetId, BoxCenter = point }, BuiltInCategory.OST_Viewers);
            vp.Name = document.GetElement(viewId).Name;
            document.GetElement(viewId).get_Parameter(BuiltInParameter.VIEW_REFERENCING_SHEET).SetRaw(((ViewSheet)document.GetElement(viewSheetId)).SheetNumber);
            vp.AddParameter("Sheet Number", StorageType.String, ((ViewSheet)document.GetElement(viewSheetId)).SheetNumber, BuiltInParameter.VIEWPORT_SHEET_NUMBER, true);
            vp.AddParameter("Detail Number", StorageType.String, document.Elements.OfType<Viewport>().Count(p => p.SheetId == viewSheetId).ToString());
            return vp;
        }
    }

    public enum ViewportRotation { None, Clockwise, Counterclockwise }

    public class ScheduleSheetInstance : Element
    {
        public ElementId ScheduleId { get; internal set; }
        public XYZ Point { get; set; }
        public static ScheduleSheetInstance Create(Document document, ElementId viewSheetId, ElementId scheduleId, XYZ origin) =>
            document.AddElement(new ScheduleSheetInstance { ScheduleId = scheduleId, Point = origin, OwnerViewId = viewSheetId }, BuiltInCategory.OST_Schedules);
    }

    public class ViewFamilyType : ElementType
    {
        public ViewFamily ViewFamily { get; set; } = ViewFamily.FloorPlan;
        internal ViewType ViewType => ViewFamily == ViewFamily.CeilingPlan ? ViewType.CeilingPlan : ViewFamily == ViewFamily.StructuralPlan ? ViewType.EngineeringPlan : ViewType.FloorPlan;
    }

    public enum ViewFamily { Invalid, FloorPlan, CeilingPlan, StructuralPlan, AreaPlan, Section, Elevation, ThreeDimensional, Drafting, Sheet, Schedule, Legend }

    /// <summary>A named, printable set of views.</summary>
    public class ViewSheetSet : Element, IViewSheetSet
    {
        private IList<View> ordered;
        public ViewSet Views { get; set; } = new ViewSet();
        /// <summary>The views in print order: as set, else the set's views in the order they were added.</summary>
        public IList<View> OrderedViewList
        {
            get => ordered ?? Views.Cast<View>().ToList();
            set => ordered = value?.ToList();
        }
        public bool IsAutomatic { get; set; } = true;
    }

    public class ViewSet : IEnumerable
    {
        private readonly List<View> items = new List<View>();
        public ViewSet() { }
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public bool Insert(View item) { if (items.Contains(item)) return false; items.Add(item); return true; }
        public bool Contains(View item) => items.Contains(item);
        public int Erase(View item) => items.Remove(item) ? 1 : 0;
        public void Clear() => items.Clear();
        public IEnumerator GetEnumerator() => items.GetEnumerator();
        public ViewSetIterator ForwardIterator() => new ViewSetIterator(items);
    }

    public class ViewSetIterator : IEnumerator
    {
        private readonly List<View> items;
        private int index = -1;
        internal ViewSetIterator(List<View> items) { this.items = items; }
        public object Current => items[index];
        public bool MoveNext() => ++index < items.Count;
        public void Reset() { index = -1; }
    }

    public class OverrideGraphicSettings : IDisposable
    {
        public OverrideGraphicSettings() { }
        public OverrideGraphicSettings(OverrideGraphicSettings other)
        {
            Halftone = other.Halftone; ProjectionLineColor = other.ProjectionLineColor; CutLineColor = other.CutLineColor;
            SurfaceForegroundPatternId = other.SurfaceForegroundPatternId; SurfaceForegroundPatternColor = other.SurfaceForegroundPatternColor;
            CutForegroundPatternId = other.CutForegroundPatternId; CutForegroundPatternColor = other.CutForegroundPatternColor;
        }
        public bool Halftone { get; private set; }
        public Color ProjectionLineColor { get; private set; } = Color.InvalidColorValue;
        public Color CutLineColor { get; private set; } = Color.InvalidColorValue;
        public ElementId SurfaceForegroundPatternId { get; private set; } = ElementId.InvalidElementId;
        public Color SurfaceForegroundPatternColor { get; private set; } = Color.InvalidColorValue;
        public ElementId CutForegroundPatternId { get; private set; } = ElementId.InvalidElementId;
        public Color CutForegroundPatternColor { get; private set; } = Color.InvalidColorValue;
        public OverrideGraphicSettings SetHalftone(bool halftone) { Halftone = halftone; return this; }
        public OverrideGraphicSettings SetProjectionLineColor(Color color) { ProjectionLineColor = color; return this; }
        public OverrideGraphicSettings SetCutLineColor(Color color) { CutLineColor = color; return this; }
        public OverrideGraphicSettings SetSurfaceForegroundPatternId(ElementId id) { SurfaceForegroundPatternId = id; return this; }
        public OverrideGraphicSettings SetSurfaceForegroundPatternColor(Color color) { SurfaceForegroundPatternColor = color; return this; }
        public OverrideGraphicSettings SetCutForegroundPatternId(ElementId id) { CutForegroundPatternId = id; return this; }
        public OverrideGraphicSettings SetCutForegroundPatternColor(Color color) { CutForegroundPatternColor = color; return this; }
        public void Dispose() { }
    }

    public class PrintManager
    {
        private readonly Document doc;
        internal PrintManager(Document doc) { this.doc = doc; ViewSheetSetting = new ViewSheetSetting(doc); }
        public PrintRange PrintRange { get; set; } = PrintRange.Current;
        public ViewSheetSetting ViewSheetSetting { get; }
        /// <summary>
        /// The body is empty, so nothing is applied, unlike Revit, which applies the print
        /// settings.
        /// </summary>
        public void Apply() { }
    }

    public class ViewSheetSetting
    {
        private readonly Document doc;
        internal ViewSheetSetting(Document doc) { this.doc = doc; CurrentViewSheetSet = new ViewSheetSet(); }
        public IViewSheetSet CurrentViewSheetSet { get; set; }
        /// <summary>
        /// This only gives true and stores nothing, unlike Revit, which saves the current view
        /// sheet set.
        /// </summary>
        public bool Save() => true;
        public bool SaveAs(string newName)
        {
            var set = doc.AddElement(new ViewSheetSet { Name = newName, Views = CurrentViewSheetSet.Views });
            CurrentViewSheetSet = set;
            return true;
        }
        /// <summary>
        /// This only gives true and removes no set, unlike Revit, which deletes the current view
        /// sheet set.
        /// </summary>
        public bool Delete() => true;
    }

    public interface IViewSheetSet
    {
        ViewSet Views { get; set; }
        IList<View> OrderedViewList { get; set; }
        bool IsAutomatic { get; set; }
    }
}
