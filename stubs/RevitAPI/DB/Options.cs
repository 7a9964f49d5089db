// Stand-in for the Revit API (RevitAPI.dll): the option objects passed to open, save, export and
// worksharing calls, model paths (local and cloud), element/document sets and the updater registry.
// Options only hold the values set on them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// Builds file and cloud model paths, and keeps updater registrations and their trigger filters
    /// in static dictionaries keyed by updater id and shared by the whole process.
    /// </summary>
    public class SaveAsOptions
    {
        private WorksharingSaveAsOptions worksharing;
        public bool OverwriteExistingFile { get; set; }
        public bool Compact { get; set; }
        public ElementId PreviewViewId { get; set; } = ElementId.InvalidElementId;
        public void SetWorksharingOptions(WorksharingSaveAsOptions options) { worksharing = options; }
    }

    public class WorksharingSaveAsOptions
    {
        public bool SaveAsCentral { get; set; }
    }

    public class SaveOptions
    {
        public bool Compact { get; set; }
        public ElementId PreviewViewId { get; set; } = ElementId.InvalidElementId;
    }

    public class OpenOptions
    {
        private WorksetConfiguration worksets = new WorksetConfiguration();
        public DetachFromCentralOption DetachFromCentralOption { get; set; } = DetachFromCentralOption.DoNotDetach;
    }

    public interface IOpenFromCloudCallback
    {
        OpenConflictResult OnOpenConflict(OpenConflictScenario scenario);
    }

    public class DWGExportOptions
    {
        public LineScaling LineScaling { get; set; } = LineScaling.ViewScale;
        public bool MergedViews { get; set; }
        public ACADVersion FileVersion { get; set; }
        public static DWGExportOptions GetPredefinedOptions(Document document, string setupName) =>
            (document.GetElement(ExportDWGSettingsLookup.Find(document, setupName)) as ExportDWGSettings)?.GetDWGExportOptions() ?? (string.IsNullOrEmpty(setupName) ? new DWGExportOptions() : null);
    }

    internal static class ExportDWGSettingsLookup
    {
        internal static ElementId Find(Document doc, string name) =>
            new FilteredElementCollector(doc).OfClass(typeof(ExportDWGSettings)).FirstOrDefault(e => e.Name == name)?.Id ?? ElementId.InvalidElementId;
    }

    public enum ACADVersion { Default, R2007, R2010, R2013, R2018 }

    public class DWFExportOptions { public bool MergedViews { get; set; } }
    public class DWFXExportOptions : DWFExportOptions { }
    public class FBXExportOptions { public bool StopOnError { get; set; } }

    public class IFCExportOptions
    {
        private readonly Dictionary<string, string> options = new Dictionary<string, string>();
        public IFCVersion FileVersion { get; set; } = IFCVersion.IFC2x2;
        public int SpaceBoundaryLevel { get; set; }
        public bool WallAndColumnSplitting { get; set; }
        public ElementId FilterViewId { get; set; } = ElementId.InvalidElementId;
        public void AddOption(string name, string value) { options[name] = value; }
    }

    public class PDFExportOptions : IDisposable
    {
        public string FileName { get; set; } = "";
        public bool Combine { get; set; }
        public ExportPaperFormat PaperFormat { get; set; } = ExportPaperFormat.Default;
        public ZoomType ZoomType { get; set; } = ZoomType.Zoom;
        public int ZoomPercentage { get; set; } = 100;
        public PageOrientationType PaperOrientation { get; set; } = PageOrientationType.Auto;
        public ColorDepthType ColorDepth { get; set; } = ColorDepthType.Color;
        public bool StopOnError { get; set; }
        /// <summary>
        /// Always true here, even after Dispose, while in Revit it becomes false once the object
        /// has been disposed.
        /// </summary>
        public bool IsValidObject => true;
        public void Dispose() { }
    }
    public enum ExportPaperFormat { Default, ISO_A0, ISO_A1, ISO_A2, ISO_A3, ISO_A4, ANSI_A, ANSI_B, ANSI_C, ANSI_D, ANSI_E, ARCH_D, ARCH_E }
    public enum ZoomType { FitToPage, Zoom }
    public enum PageOrientationType { Landscape, Portrait, Auto }
    public enum ColorDepthType { BlackLine, GrayScale, Color }

    public class TransactWithCentralOptions { }

    public class RelinquishOptions
    {
        public RelinquishOptions(bool relinquishEverything)
        {
            StandardWorksets = ViewWorksets = FamilyWorksets = UserWorksets = CheckedOutElements = relinquishEverything;
        }
        public bool StandardWorksets { get; set; }
        public bool ViewWorksets { get; set; }
        public bool FamilyWorksets { get; set; }
        public bool UserWorksets { get; set; }
        public bool CheckedOutElements { get; set; }
    }

    public class SynchronizeWithCentralOptions
    {
        private RelinquishOptions relinquish = new RelinquishOptions(true);
        public string Comment { get; set; } = "";
        public bool Compact { get; set; }
        public void SetRelinquishOptions(RelinquishOptions options) { relinquish = options; }
    }

    public static class WorksharingUtils
    {
        /// <summary>
        /// Returns an empty result and changes nothing here, while Revit gives up the ownership in
        /// the central model and reports the relinquished items.
        /// </summary>
        public static RelinquishedItems RelinquishOwnership(Document document, RelinquishOptions generalCategories, TransactWithCentralOptions options) => new RelinquishedItems();
    }
    public class RelinquishedItems
    {
    }

    /// <summary>A path to a model: a file path, or a cloud path made of region, project and model GUIDs.</summary>
    public class ModelPath
    {
        internal ModelPath(string path) { UserVisiblePath = path ?? ""; }
        internal ModelPath(string region, Guid project, Guid model) { Region = region; ProjectGuid = project; ModelGuid = model; CloudPath = true; UserVisiblePath = $"Autodesk Docs://{project}/{model}.rvt"; }
        internal string UserVisiblePath { get; }
        internal Guid ProjectGuid { get; }
        internal Guid ModelGuid { get; }
        public string Region { get; } = "";
        public bool CloudPath { get; }
        public bool Empty => UserVisiblePath.Length == 0;
        public Guid GetModelGUID() => ModelGuid;
        public Guid GetProjectGUID() => ProjectGuid;
        public bool Compare(ModelPath other) => other != null && other.UserVisiblePath == UserVisiblePath;
        public override string ToString() => UserVisiblePath;
    }

    public class FilePath : ModelPath
    {
        public FilePath(string path) : base(path) { }
    }

    public static class ModelPathUtils
    {
        public static string CloudRegionUS => "US";
        public static string ConvertModelPathToUserVisiblePath(ModelPath path) => path?.UserVisiblePath ?? "";
        public static ModelPath ConvertUserVisiblePathToModelPath(string strPath) => new FilePath(strPath);
        public static ModelPath ConvertCloudGUIDsToCloudPath(string region, Guid projectGuid, Guid modelGuid) => new ModelPath(region, projectGuid, modelGuid);
    }

    public class ElementSet : IEnumerable
    {
        private readonly List<Element> items = new List<Element>();
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public bool Insert(Element item) { if (items.Contains(item)) return false; items.Add(item); return true; }
        public bool Contains(Element item) => items.Contains(item);
        public int Erase(Element item) => items.Remove(item) ? 1 : 0;
        public void Clear() => items.Clear();
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class DocumentSet : IEnumerable
    {
        private readonly IEnumerable<Document> source;
        internal DocumentSet(IEnumerable<Document> source) { this.source = source; }
        public int Size => source.Count();
        public bool IsEmpty => !source.Any();
        public bool Contains(Document item) => source.Contains(item);
        public IEnumerator GetEnumerator() => source.ToList().GetEnumerator();
        public DocumentSetIterator ForwardIterator() => new DocumentSetIterator(source.ToList());
    }

    public class DocumentSetIterator : IEnumerator
    {
        private readonly List<Document> items;
        private int index = -1;
        internal DocumentSetIterator(List<Document> items) { this.items = items; }
        public object Current => items[index];
        public bool MoveNext() => ++index < items.Count;
        public void Reset() { index = -1; }
    }

    // Dynamic model updaters: registered updaters are kept; 013 registers one and adds its triggers.
    public interface IUpdater
    {
        void Execute(UpdaterData data);
        UpdaterId GetUpdaterId();
        ChangePriority GetChangePriority();
        string GetUpdaterName();
        string GetAdditionalInformation();
    }

    public class UpdaterData
    {
        private readonly Document doc;
        private readonly ICollection<ElementId> added;
        public UpdaterData(Document document, ICollection<ElementId> addedElementIds) { doc = document; added = addedElementIds; }
        public Document GetDocument() => doc;
        public ICollection<ElementId> GetAddedElementIds() => added;
    }

    public class ChangeType
    {
        private ChangeType() { }
        internal static ChangeType Addition { get; } = new ChangeType();
    }

    public static class UpdaterRegistry
    {
        private static readonly Dictionary<UpdaterId, IUpdater> updaters = new Dictionary<UpdaterId, IUpdater>();
        private static readonly Dictionary<UpdaterId, List<ElementFilter>> triggers = new Dictionary<UpdaterId, List<ElementFilter>>();

        public static void RegisterUpdater(IUpdater updater) => RegisterUpdater(updater, false);
        public static void RegisterUpdater(IUpdater updater, bool isOptional)
        {
            var id = updater.GetUpdaterId();
            if (updaters.ContainsKey(id)) throw new Autodesk.Revit.Exceptions.ArgumentException("The updater is already registered.");
            updaters[id] = updater;
        }
        /// <summary>
        /// The document and isOptional are ignored here, so the updater applies to every document,
        /// whereas Revit registers it for the given document only.
        /// </summary>
        public static void RegisterUpdater(IUpdater updater, Document document, bool isOptional) => RegisterUpdater(updater, isOptional);
        public static void UnregisterUpdater(UpdaterId id) { updaters.Remove(id); triggers.Remove(id); }
        /// <summary>
        /// Unregisters the updater for all documents here, not just for the given one.
        /// </summary>
        public static void UnregisterUpdater(UpdaterId id, Document document) => UnregisterUpdater(id);
        /// <summary>
        /// The change type is ignored here, so a trigger is not tied to additions, modifications or
        /// deletions as it is in Revit.
        /// </summary>
        public static void AddTrigger(UpdaterId id, ElementFilter filter, ChangeType change)
        {
            if (!triggers.TryGetValue(id, out var l)) triggers[id] = l = new List<ElementFilter>();
            l.Add(filter);
        }
        public static void AddTrigger(UpdaterId id, Document document, ElementFilter filter, ChangeType change) => AddTrigger(id, filter, change);
        /// <summary>
        /// Removes every trigger of the updater whatever the document, whereas Revit removes only
        /// the triggers for the given document.
        /// </summary>
        public static void RemoveDocumentTriggers(UpdaterId id, Document document) { triggers.Remove(id); }
    }
}
