// Stand-in for the Revit API (RevitAPI.dll): Document. A document holds its elements by ElementId,
// a path and a title; saving, exporting and cloud calls only record what they were asked.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.ApplicationServices;

namespace Autodesk.Revit.DB
{
    public class Document : IDisposable
    {
        private readonly Dictionary<long, Element> elements = new Dictionary<long, Element>();
        private readonly Dictionary<BuiltInCategory, Category> categories = new Dictionary<BuiltInCategory, Category>();
        private readonly Dictionary<ElementTypeGroup, ElementId> defaultTypes = new Dictionary<ElementTypeGroup, ElementId>();
        internal long nextId = 1000;
        private bool closed;
        internal int openTransactions;
        internal readonly Stack<Transaction> currentTransactions = new Stack<Transaction>();

        /// <summary>Opens an empty in-memory document; the host (or Application) gives it its path.</summary>
        public Document(Application application = null, string pathName = "")
        {
            Application = application;
            PathName = pathName ?? "";
            Create = new Creation.Document(this);
            Settings = new Settings(this);
            ProjectInformation = AddElement(new ProjectInfo(), BuiltInCategory.OST_ProjectInformation);
            PrintManager = new PrintManager(this);
        }

        public Application Application { get; internal set; }
        public string PathName { get; internal set; }
        public string Title => PathName.Length == 0 ? "Project1" : Path.GetFileNameWithoutExtension(PathName);
        public bool IsValidObject => !closed;
        public bool IsModified { get; internal set; }
        public bool IsReadOnly => false;
        public bool IsReadOnlyFile { get; set; }
        public bool IsModifiable => openTransactions > 0;
        public bool IsFamilyDocument { get; set; }
        public bool IsWorkshared { get; set; }
        public bool IsDetached { get; set; }
        public bool IsLinked { get; set; }
        public bool IsModelInCloud { get; set; }
        public DisplayUnit DisplayUnitSystem { get; set; } = DisplayUnit.IMPERIAL;
        public View ActiveView { get; set; }
        public Creation.Document Create { get; }
        public Settings Settings { get; }
        public ProjectInfo ProjectInformation { get; }
        public PrintManager PrintManager { get; }
        public Units Units { get; set; } = new Units(UnitSystem.Imperial);

        internal IEnumerable<Element> Elements => elements.Values.Where(e => !e.deleted);

        /// <summary>Adds an element to this document under a new id (host hook; the creating calls use it too).</summary>
        public T AddElement<T>(T element, BuiltInCategory category = BuiltInCategory.INVALID) where T : Element
        {
            // No open transaction is required here, whereas Revit throws when a document is
            // changed outside one. This also holds for Delete and for the Create calls that go
            // through this method.
            element.Document = this;
            element.Id = new ElementId(nextId++);
            element.UniqueId = Guid.NewGuid().ToString() + "-" + element.Id.Value.ToString("x8");
            element.deleted = false;
            if (category != BuiltInCategory.INVALID) element.Category = Category.GetCategory(this, category);
            elements[element.Id.Value] = element;
            IsModified = true;
            return element;
        }

        internal Category GetOrAddCategory(BuiltInCategory bic)
        {
            if (!categories.TryGetValue(bic, out var c))
            {
                c = new Category(this, bic);
                categories[bic] = c;
            }
            return c;
        }
        internal IEnumerable<Category> Categories => categories.Values;

        public Element GetElement(ElementId id) =>
            id != null && elements.TryGetValue(id.Value, out var e) && !e.deleted ? e : null;
        public Element GetElement(string uniqueId) => Elements.FirstOrDefault(e => e.UniqueId == uniqueId);
        public Element GetElement(Reference reference) => reference == null ? null : GetElement(reference.ElementId);

        /// <summary>Deletes the element and what depends on it (view-owned and grouped members, hosted elements).</summary>
        public ICollection<ElementId> Delete(ElementId elementId)
        {
            var removed = new List<ElementId>();
            var e = GetElement(elementId);
            if (e == null) throw new Autodesk.Revit.Exceptions.ArgumentException("The element does not exist in the document.");
            Remove(e, removed);
            IsModified = true;
            return removed;
        }

        /// <summary>
        /// Links a CAD file: a CAD link type for the file (one per file) and an import instance of it, owned by
        /// the view when the options ask for this view only.
        /// </summary>
        public bool Link(string file, DWGImportOptions options, View pDBView, out ElementId elementId)
        {
            var name = System.IO.Path.GetFileName(file);
            var type = Elements.OfType<CADLinkType>().FirstOrDefault(t => t.Name == name) ?? AddElement(new CADLinkType { Name = name });
            type.LoadFrom(file);
            var instance = AddElement(new ImportInstance { TypeId = type.Id, IsLinked = true, Name = name });
            if (options != null && options.ThisViewOnly && pDBView != null) instance.OwnerViewId = pDBView.Id;
            elementId = instance.Id;
            return true;
        }

        /// <summary>Element types that no element of the document is of (optionally only in the given categories).</summary>
        public ISet<ElementId> GetUnusedElements(ISet<ElementId> categories)
        {
            var used = new HashSet<ElementId>(Elements.Where(e => !(e is ElementType)).Select(e => e.GetTypeId()).Where(t => t != null));
            return new HashSet<ElementId>(Elements.OfType<ElementType>()
                .Where(t => !used.Contains(t.Id) && (categories == null || categories.Count == 0 || (t.Category != null && categories.Contains(t.Category.Id))))
                .Select(t => t.Id));
        }

        public ICollection<ElementId> Delete(ICollection<ElementId> elementIds)
        {
            var removed = new List<ElementId>();
            foreach (var id in elementIds.ToList())
            {
                var e = GetElement(id);
                if (e != null) Remove(e, removed);
            }
            IsModified = true;
            return removed;
        }

        /// <summary>Drops the elements added from the given id on (a transaction's roll-back).</summary>
        internal void RemoveAddedSince(long firstId)
        {
            foreach (var e in elements.Values.Where(e => e.Id.Value >= firstId)) e.deleted = true;
        }

        private void Remove(Element e, List<ElementId> removed)
        {
            if (e.deleted) return;
            e.deleted = true;
            removed.Add(e.Id);
            foreach (var dep in Elements.Where(x => x.OwnerViewId == e.Id || x.GroupId == e.Id || x.HostInternal == e).ToList())
                Remove(dep, removed);
        }

        public ElementId GetDefaultElementTypeId(ElementTypeGroup defaultTypeId) =>
            defaultTypes.TryGetValue(defaultTypeId, out var id) ? id : ElementId.InvalidElementId;
        public void SetDefaultElementTypeId(ElementTypeGroup defaultTypeId, ElementId typeId) { defaultTypes[defaultTypeId] = typeId; }

        public Units GetUnits() => Units.Copy();
        /// <summary>
        /// Does nothing here, unlike Revit, which regenerates the model's geometry and views.
        /// </summary>
        public void Regenerate() { }

        public void Save() => Save(null);
        public void Save(SaveOptions options)
        {
            // Nothing is written here, and a document that has never been saved goes through as
            // well, whereas Revit throws for a document with no file.
            if (Application != null && !Application.RaiseSaving(this)) return;
            IsModified = false;
            Application?.RaiseSaved(this);
        }
        public void SaveAs(string filepath) => SaveAs(filepath, null);
        public void SaveAs(string filepath, SaveAsOptions options)
        {
            // Only the path changes. No DocumentSavingAs event is raised and no file is written,
            // unlike Revit, which raises the cancellable pre-event and writes the file.
            PathName = filepath;
            IsModified = false;
            Application?.RaiseSavedAs(this);
        }
        public void SaveAs(ModelPath path, SaveAsOptions options) => SaveAs(ModelPathUtils.ConvertModelPathToUserVisiblePath(path), options);
        public bool Close() => Close(true);
        public bool Close(bool saveModified)
        {
            // This stub does not refuse to close the active document, as Revit does, and it closes
            // documents with no Application without any events.
            if (Application != null && !Application.RaiseClosing(this)) return false;
            if (saveModified && IsModified) Save();
            closed = true;
            Application?.documents.Remove(this);
            Application?.RaiseClosed(this);
            return true;
        }
        public void Dispose() { }

        // Exports write nothing here; they report success.
        public bool Export(string folder, string name, ICollection<ElementId> views, DWGExportOptions options) => true;
        public bool Export(string folder, string name, IFCExportOptions options) => true;
        public bool Export(string folder, string name, ViewSet views, FBXExportOptions options) => true;
        public bool Export(string folder, string name, ViewSet views, DWFExportOptions options) => true;
        public bool Export(string folder, string name, ViewSet views, DWFXExportOptions options) => true;
        public bool Export(string folder, IList<ElementId> viewIds, PDFExportOptions options) => true;

        public bool LoadFamily(string filename) => LoadFamily(filename, null, out _);
        public bool LoadFamily(string filename, out Family family) => LoadFamily(filename, null, out family);
        public bool LoadFamily(string filename, IFamilyLoadOptions options, out Family family)
        {
            // Revit loads the family's content and returns false when a family of that name is
            // already loaded. This stub needs only an existing file and adds a new empty Family on
            // every call.
            family = null;
            if (!File.Exists(filename)) return false;
            family = AddElement(new Family { Name = Path.GetFileNameWithoutExtension(filename) });
            return true;
        }

        // Worksharing and cloud.
        private readonly WorksetTable worksetTable = new WorksetTable();
        public WorksetTable GetWorksetTable() => worksetTable;
        public ModelPath GetWorksharingCentralModelPath() => IsWorkshared ? ModelPathUtils.ConvertUserVisiblePathToModelPath(CentralPath ?? PathName) : null;
        public string CentralPath { get; set; }
        public Guid CloudProjectGuid { get; set; }
        public Guid CloudModelGuid { get; set; }
        public string CloudProjectId { get; set; } = "";
        public string CloudHubId { get; set; } = "";
        public string CloudFolderId { get; set; } = "";
        public ModelPath GetCloudModelPath() => IsModelInCloud ? ModelPathUtils.ConvertCloudGUIDsToCloudPath(ModelPathUtils.CloudRegionUS, CloudProjectGuid, CloudModelGuid) : null;
        public string GetProjectId() => CloudProjectId;
        public string GetHubId() => CloudHubId;
        public string GetCloudFolderId(bool forceRefresh) => CloudFolderId;
        public string GetCloudFolderId() => CloudFolderId;
        public void SaveCloudModel() { IsModified = false; }
        public void SaveAsCloudModel(Guid accountId, Guid projectId, string folderId, string modelName)
        {
            // Nothing is uploaded here. The model only takes the given project and folder and a
            // fresh model GUID, and accountId is ignored.
            IsModelInCloud = true; CloudProjectGuid = projectId; CloudFolderId = folderId ?? ""; CloudModelGuid = Guid.NewGuid();
            PathName = modelName; IsModified = false;
        }
        public void SynchronizeWithCentral(TransactWithCentralOptions transactOptions, SynchronizeWithCentralOptions syncOptions) { IsModified = false; }

        /// <summary>Posts a failure to the open transaction; its failures preprocessor sees it at commit.</summary>
        public FailureMessageKey PostFailure(FailureMessage failure)
        {
            if (currentTransactions.Count == 0) throw new Autodesk.Revit.Exceptions.InvalidOperationException("No transaction is open.");
            currentTransactions.Peek().posted.Add(failure);
            return new FailureMessageKey();
        }

        public override string ToString() => Title;
    }

    public class Settings
    {
        private readonly Document doc;
        internal Settings(Document doc) { this.doc = doc; }
        public Categories Categories => new Categories(doc);
    }

    public class FailureMessageKey { }
}
