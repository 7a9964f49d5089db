// Stand-in for the Revit API (RevitAPI.dll): Autodesk.Revit.ApplicationServices (Application,
// ControlledApplication) and Autodesk.Revit.DB.Events. The application keeps its open documents and
// raises the document events when documents are opened, saved and closed.
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace Autodesk.Revit.ApplicationServices
{
    public class Application : IDisposable
    {
        internal readonly List<Document> documents = new List<Document>();

        public Application() { }

        public DocumentSet Documents => new DocumentSet(documents);
        public string Username { get; set; } = Environment.UserName;
        public string VersionName => "Autodesk Revit 2025";
        public string VersionNumber => "2025";
        public string VersionBuild => "25.0.0.0";
        public ProductType Product => ProductType.Revit;
        public double ShortCurveTolerance => 1.0 / 256.0;
        public string RecordingJournalFilename { get; set; } = "";
        public bool IsValidObject => true;

        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened;
        public event EventHandler<DocumentClosingEventArgs> DocumentClosing;
        public event EventHandler<DocumentClosedEventArgs> DocumentClosed;
        public event EventHandler<DocumentSavingEventArgs> DocumentSaving;
        public event EventHandler<DocumentSavedEventArgs> DocumentSaved;
        public event EventHandler<DocumentSavedAsEventArgs> DocumentSavedAs;
        public event EventHandler<FailuresProcessingEventArgs> FailuresProcessing;
        public event EventHandler<ApplicationInitializedEventArgs> ApplicationInitialized;

        /// <summary>Opens a document; the file itself is not read (a host may fill the document afterwards).</summary>
        public Document OpenDocumentFile(string fileName)
        {
            // Unlike Revit, which reads the file and throws if it is missing or cannot be opened,
            // this stub reads nothing. It makes an empty document that only records the given
            // path.
            var doc = new Document(this, fileName);
            documents.Add(doc);
            DocumentOpened?.Invoke(this, new DocumentOpenedEventArgs(doc));
            return doc;
        }
        /// <summary>
        /// The open options are ignored here, so detach and workset choices have no effect, unlike
        /// Revit, which applies them when opening.
        /// </summary>
        public Document OpenDocumentFile(ModelPath modelPath, OpenOptions openOptions) =>
            OpenDocumentFile(ModelPathUtils.ConvertModelPathToUserVisiblePath(modelPath));
        public Document OpenDocumentFile(ModelPath modelPath, OpenOptions openOptions, IOpenFromCloudCallback callback) =>
            OpenDocumentFile(modelPath, openOptions);
        /// <summary>
        /// Revit imports the IFC file into a new document; this stub opens it like any other path,
        /// as an empty document.
        /// </summary>
        public Document OpenIFCDocument(string fileName) => OpenDocumentFile(fileName);
        public Document NewProjectDocument(UnitSystem unitSystem)
        {
            var doc = new Document(this) { Units = new Units(unitSystem), DisplayUnitSystem = unitSystem == UnitSystem.Metric ? DisplayUnit.METRIC : DisplayUnit.IMPERIAL };
            documents.Add(doc);
            return doc;
        }
        /// <summary>
        /// The template file is ignored here: the result is always a blank imperial document,
        /// unlike Revit, which builds the project from the template.
        /// </summary>
        public Document NewProjectDocument(string templateFileName) => NewProjectDocument(UnitSystem.Imperial);

        /// <summary>Adds a document the host made itself (host hook).</summary>
        public void AddDocument(Document document)
        {
            document.Application = this;
            if (!documents.Contains(document)) documents.Add(document);
        }

        internal bool RaiseClosing(Document doc)
        {
            var e = new DocumentClosingEventArgs(doc);
            DocumentClosing?.Invoke(this, e);
            return !e.IsCancelled();
        }
        internal void RaiseClosed(Document doc) => DocumentClosed?.Invoke(this, new DocumentClosedEventArgs(doc));
        internal bool RaiseSaving(Document doc)
        {
            var e = new DocumentSavingEventArgs(doc);
            DocumentSaving?.Invoke(this, e);
            return !e.IsCancelled();
        }
        internal void RaiseSaved(Document doc) => DocumentSaved?.Invoke(this, new DocumentSavedEventArgs(doc));
        internal void RaiseSavedAs(Document doc) => DocumentSavedAs?.Invoke(this, new DocumentSavedAsEventArgs(doc));
        internal void RaiseFailuresProcessing(FailuresProcessingEventArgs e) => FailuresProcessing?.Invoke(this, e);
        /// <summary>Raised by the host once it has started.</summary>
        public void RaiseApplicationInitialized() => ApplicationInitialized?.Invoke(this, new ApplicationInitializedEventArgs());

        public void Dispose() { }
    }

    /// <summary>The application as an add-in sees it during start-up: the same events as Application.</summary>
    public class ControlledApplication
    {
        private readonly Application app;
        public ControlledApplication(Application application) { app = application; }
        internal Application Application => app;

        public string VersionName => app.VersionName;
        public string VersionNumber => app.VersionNumber;
        public string VersionBuild => app.VersionBuild;
        public string Username => app.Username;
        public bool IsValidObject => true;

        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened { add => app.DocumentOpened += value; remove => app.DocumentOpened -= value; }
        public event EventHandler<DocumentClosingEventArgs> DocumentClosing { add => app.DocumentClosing += value; remove => app.DocumentClosing -= value; }
        public event EventHandler<DocumentClosedEventArgs> DocumentClosed { add => app.DocumentClosed += value; remove => app.DocumentClosed -= value; }
        public event EventHandler<DocumentSavingEventArgs> DocumentSaving { add => app.DocumentSaving += value; remove => app.DocumentSaving -= value; }
        public event EventHandler<DocumentSavedEventArgs> DocumentSaved { add => app.DocumentSaved += value; remove => app.DocumentSaved -= value; }
        public event EventHandler<DocumentSavedAsEventArgs> DocumentSavedAs { add => app.DocumentSavedAs += value; remove => app.DocumentSavedAs -= value; }
        public event EventHandler<FailuresProcessingEventArgs> FailuresProcessing { add => app.FailuresProcessing += value; remove => app.FailuresProcessing -= value; }
        public event EventHandler<ApplicationInitializedEventArgs> ApplicationInitialized { add => app.ApplicationInitialized += value; remove => app.ApplicationInitialized -= value; }
    }

    public enum ProductType { Revit, MEP, Structure, Architecture, LT }
}

namespace Autodesk.Revit.DB.Events
{
    /// <summary>Base of the event arguments; the UI library's arguments keep their host object here.</summary>
    public class RevitEventArgs : EventArgs
    {
        private readonly object proxy;
        public RevitEventArgs() { }
        protected internal RevitEventArgs(object proxy) { this.proxy = proxy; }
        internal object getProxy() => proxy;
    }

    public class RevitAPIEventArgs : RevitEventArgs
    {
        public RevitAPIEventArgs() { }
        protected internal RevitAPIEventArgs(object proxy) : base(proxy) { }
    }

    public class RevitAPISingleEventArgs : RevitAPIEventArgs
    {
        public RevitAPISingleEventArgs() { }
        protected internal RevitAPISingleEventArgs(object proxy) : base(proxy) { }
    }

    public class RevitAPIPreEventArgs : RevitAPIEventArgs
    {
        private bool cancelled;
        public RevitAPIPreEventArgs() { }
        protected internal RevitAPIPreEventArgs(object proxy) : base(proxy) { }
        public void Cancel() { cancelled = true; }
        public bool IsCancelled() => cancelled;
    }

    public class RevitAPIPostEventArgs : RevitAPIEventArgs
    {
        public RevitAPIPostEventArgs() { }
        protected internal RevitAPIPostEventArgs(object proxy) : base(proxy) { }
        public RevitAPIEventStatus Status { get; internal set; } = RevitAPIEventStatus.Succeeded;
    }

    public class RevitAPIPreDocEventArgs : RevitAPIPreEventArgs
    {
        public RevitAPIPreDocEventArgs(Document document) { Document = document; }
        protected internal RevitAPIPreDocEventArgs(object proxy) : base(proxy) { }
        public Document Document { get; protected internal set; }
    }

    public class RevitAPIPostDocEventArgs : RevitAPIPostEventArgs
    {
        public RevitAPIPostDocEventArgs(Document document) { Document = document; }
        protected internal RevitAPIPostDocEventArgs(object proxy) : base(proxy) { }
        public Document Document { get; protected internal set; }
    }

    public enum RevitAPIEventStatus { Failed = -1, Succeeded = 0, Cancelled = 1 }

    public class DocumentOpenedEventArgs : RevitAPIPostDocEventArgs { public DocumentOpenedEventArgs(Document document) : base(document) { } }
    public class DocumentClosingEventArgs : RevitAPIPreDocEventArgs
    {
        /// <summary>
        /// DocumentId is the document's hash code in this stub, so the closing and closed arguments
        /// for one document carry the same number.
        /// </summary>
        public DocumentClosingEventArgs(Document document) : base(document) { DocumentId = document?.GetHashCode() ?? 0; }
        public int DocumentId { get; }
    }
    public class DocumentClosedEventArgs : RevitAPIPostEventArgs
    {
        public DocumentClosedEventArgs(Document document) { DocumentId = document?.GetHashCode() ?? 0; }
        public int DocumentId { get; }
    }
    public class DocumentSavingEventArgs : RevitAPIPreDocEventArgs { public DocumentSavingEventArgs(Document document) : base(document) { } }
    public class DocumentSavedEventArgs : RevitAPIPostDocEventArgs { public DocumentSavedEventArgs(Document document) : base(document) { } }
    public class DocumentSavedAsEventArgs : RevitAPIPostDocEventArgs { public DocumentSavedAsEventArgs(Document document) : base(document) { } }
    public class ApplicationInitializedEventArgs : RevitAPISingleEventArgs { }

    public class FailuresProcessingEventArgs : RevitAPISingleEventArgs
    {
        private readonly FailuresAccessor accessor;
        private FailureProcessingResult result = FailureProcessingResult.Continue;
        public FailuresProcessingEventArgs(FailuresAccessor accessor) { this.accessor = accessor; }
        public FailuresAccessor GetFailuresAccessor() => accessor;
        public FailureProcessingResult GetProcessingResult() => result;
        public void SetProcessingResult(FailureProcessingResult value) { result = value; }
    }
}
