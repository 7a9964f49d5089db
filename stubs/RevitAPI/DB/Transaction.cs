// Stand-in for the Revit API (RevitAPI.dll): Transaction, SubTransaction, TransactionGroup and the
// failure-handling types. Transactions track their status; a roll-back removes the elements added
// since the start (other changes stay); warnings posted to a document while a transaction is open
// go to the failures preprocessor when it commits.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// Tracks the status of transactions, sub-transactions and groups; Transaction also keeps the
    /// document's open-transaction count and stack and, on commit, hands posted failures first to
    /// the preprocessor and then to the application's FailuresProcessing event.
    /// </summary>
    public class Transaction : IDisposable
    {
        private readonly Document doc;
        private TransactionStatus status = TransactionStatus.Uninitialized;
        private long firstId;
        private FailureHandlingOptions options = new FailureHandlingOptions();
        internal readonly List<FailureMessage> posted = new List<FailureMessage>();

        public Transaction(Document document) : this(document, "") { }
        public Transaction(Document document, string name) { doc = document; Name = name ?? ""; }

        public string Name { get; set; }
        public bool IsValidObject => true;
        public string GetName() => Name;
        public void SetName(string name) { Name = name; }
        public TransactionStatus GetStatus() => status;
        public bool HasStarted() => status != TransactionStatus.Uninitialized;
        public bool HasEnded() => status == TransactionStatus.Committed || status == TransactionStatus.RolledBack;

        /// <summary>
        /// Revit throws when a second transaction is started while one is already open in the same
        /// document; this stub counts and stacks them instead.
        /// </summary>
        public TransactionStatus Start()
        {
            if (status == TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has already been started.");
            status = TransactionStatus.Started;
            firstId = doc.nextId;
            doc.openTransactions++;
            doc.currentTransactions.Push(this);
            return status;
        }
        public TransactionStatus Start(string name) { Name = name; return Start(); }

        public TransactionStatus Commit() => Commit(options);
        public TransactionStatus Commit(FailureHandlingOptions failureOptions)
        {
            if (status != TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has not been started.");
            End();
            if (posted.Count > 0 && failureOptions.Preprocessor != null)
            {
                var accessor = new FailuresAccessor(doc, posted, failureOptions);
                var r = failureOptions.Preprocessor.PreprocessFailures(accessor);
                // A roll-back chosen here only sets the status: elements added since Start stay,
                // unlike Revit, which undoes the transaction.
                if (r == FailureProcessingResult.ProceedWithRollBack) { status = TransactionStatus.RolledBack; return status; }
            }
            if (posted.Count > 0 && doc.Application != null)
            {
                var args = new Events.FailuresProcessingEventArgs(new FailuresAccessor(doc, posted, failureOptions));
                doc.Application.RaiseFailuresProcessing(args);
                if (args.GetProcessingResult() == FailureProcessingResult.ProceedWithRollBack) { status = TransactionStatus.RolledBack; return status; }
            }
            doc.IsModified = true;
            status = TransactionStatus.Committed;
            return status;
        }

        public TransactionStatus RollBack() => RollBack(options);
        public TransactionStatus RollBack(FailureHandlingOptions failureOptions)
        {
            if (status != TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has not been started.");
            End();
            doc.RemoveAddedSince(firstId);
            status = TransactionStatus.RolledBack;
            return status;
        }

        private void End()
        {
            doc.openTransactions--;
            if (doc.currentTransactions.Count > 0 && doc.currentTransactions.Peek() == this) doc.currentTransactions.Pop();
        }

        public FailureHandlingOptions GetFailureHandlingOptions() => options;
        public void SetFailureHandlingOptions(FailureHandlingOptions options) { this.options = options; }

        public void Dispose()
        {
            if (status == TransactionStatus.Started) RollBack();
        }
    }

    public class SubTransaction : IDisposable
    {
        private readonly Document doc;
        private TransactionStatus status = TransactionStatus.Uninitialized;
        public SubTransaction(Document document) { doc = document; }
        public bool IsValidObject => true;
        public TransactionStatus GetStatus() => status;
        public bool HasStarted() => status != TransactionStatus.Uninitialized;
        public bool HasEnded() => status == TransactionStatus.Committed || status == TransactionStatus.RolledBack;
        public TransactionStatus Start()
        {
            if (!doc.IsModifiable) throw new Autodesk.Revit.Exceptions.InvalidOperationException("A sub-transaction needs an open transaction.");
            return status = TransactionStatus.Started;
        }
        public TransactionStatus Commit() => status = status == TransactionStatus.Started ? TransactionStatus.Committed : throw new Autodesk.Revit.Exceptions.InvalidOperationException("The sub-transaction has not been started.");
        /// <summary>
        /// Only the status changes here, while Revit undoes the changes made since the
        /// sub-transaction started.
        /// </summary>
        public TransactionStatus RollBack() => status = status == TransactionStatus.Started ? TransactionStatus.RolledBack : throw new Autodesk.Revit.Exceptions.InvalidOperationException("The sub-transaction has not been started.");
        public void Dispose() { if (status == TransactionStatus.Started) status = TransactionStatus.RolledBack; }
    }

    public class TransactionGroup : IDisposable
    {
        private TransactionStatus status = TransactionStatus.Uninitialized;
        public TransactionGroup(Document document) : this(document, "") { }
        /// <summary>
        /// The document is ignored in this stub.
        /// </summary>
        public TransactionGroup(Document document, string name) { Name = name ?? ""; }
        public string Name { get; set; }
        public bool IsValidObject => true;
        public TransactionStatus GetStatus() => status;
        public bool HasStarted() => status != TransactionStatus.Uninitialized;
        public bool HasEnded() => status == TransactionStatus.Committed || status == TransactionStatus.RolledBack;
        public TransactionStatus Start() => status = status == TransactionStatus.Started ? throw new Autodesk.Revit.Exceptions.InvalidOperationException("The group has already been started.") : TransactionStatus.Started;
        public TransactionStatus Start(string name) { Name = name; return Start(); }
        public TransactionStatus Commit() => End(TransactionStatus.Committed);
        /// <summary>
        /// Same as Commit here, while Revit merges the group's transactions into one undo item.
        /// </summary>
        public TransactionStatus Assimilate() => End(TransactionStatus.Committed);
        /// <summary>
        /// Only the status changes here; Revit rolls back every transaction committed inside the
        /// group.
        /// </summary>
        public TransactionStatus RollBack() => End(TransactionStatus.RolledBack);
        private TransactionStatus End(TransactionStatus to) =>
            status = status == TransactionStatus.Started ? to : throw new Autodesk.Revit.Exceptions.InvalidOperationException("The group has not been started.");
        public void Dispose() { if (status == TransactionStatus.Started) status = TransactionStatus.RolledBack; }
    }

    public class FailureHandlingOptions : IDisposable
    {
        internal IFailuresPreprocessor Preprocessor { get; private set; }
        internal bool ClearAfterRollback { get; private set; }
        internal bool ForcedModalHandling { get; private set; } = true;
        internal bool DelayedMiniWarnings { get; private set; }
        public FailureHandlingOptions SetFailuresPreprocessor(IFailuresPreprocessor preprocessor) { Preprocessor = preprocessor; return this; }
        public FailureHandlingOptions SetClearAfterRollback(bool clear) { ClearAfterRollback = clear; return this; }
        public void Dispose() { }
    }

    public interface IFailuresPreprocessor
    {
        FailureProcessingResult PreprocessFailures(FailuresAccessor failuresAccessor);
    }

    /// <summary>The failures of one commit; the preprocessor may delete warnings or resolve failures.</summary>
    public class FailuresAccessor : IDisposable
    {
        private readonly Document doc;
        private readonly List<FailureMessage> messages;
        private FailureHandlingOptions options;

        internal FailuresAccessor(Document doc, List<FailureMessage> messages, FailureHandlingOptions options)
        {
            this.doc = doc; this.messages = messages; this.options = options;
        }

        public Document GetDocument() => doc;
        public IList<FailureMessageAccessor> GetFailureMessages() => messages.Select(m => new FailureMessageAccessor(m)).ToList();
        public IList<FailureMessageAccessor> GetFailureMessages(FailureSeverity severity) => messages.Where(m => m.GetSeverity() == severity).Select(m => new FailureMessageAccessor(m)).ToList();
        public FailureSeverity GetSeverity() => messages.Count == 0 ? FailureSeverity.None : messages.Max(m => m.GetSeverity());
        public void DeleteWarning(FailureMessageAccessor failure) { if (failure.GetSeverity() == FailureSeverity.Warning) messages.Remove(failure.Message); }
        public void DeleteAllWarnings() => messages.RemoveAll(m => m.GetSeverity() == FailureSeverity.Warning);
        /// <summary>
        /// Removes the message whatever resolution has been set, while Revit applies the resolution
        /// chosen with SetCurrentResolutionType.
        /// </summary>
        public void ResolveFailure(FailureMessageAccessor failure) => messages.Remove(failure.Message);
        public void DeleteElements(IList<ElementId> idsToDelete) => doc.Delete(idsToDelete.ToList());
        public FailureHandlingOptions GetFailureHandlingOptions() => options;
        public void SetFailureHandlingOptions(FailureHandlingOptions options) { this.options = options; }
        public bool IsValidObject => true;
        public void Dispose() { }
    }

    public class FailureMessageAccessor : IDisposable
    {
        internal FailureMessageAccessor(FailureMessage message) { Message = message; }
        internal FailureMessage Message { get; }
        private FailureResolutionType currentResolution = FailureResolutionType.Invalid;

        public FailureSeverity GetSeverity() => Message.GetSeverity();
        public string GetDescriptionText() => Message.GetDescriptionText();
        public FailureDefinitionId GetFailureDefinitionId() => Message.GetFailureDefinitionId();
        public ICollection<ElementId> GetFailingElementIds() => Message.GetFailingElements();
        public bool HasResolutions() => Message.HasResolutions();
        public bool HasResolutionOfType(FailureResolutionType type) => Message.resolutions.Contains(type);
        public void SetCurrentResolutionType(FailureResolutionType type) { currentResolution = type; }
        public string GetDefaultResolutionCaption() => Message.GetDefaultResolutionCaption();
        public FailureMessage CloneFailureMessage() => Message.Clone();
        public bool IsValidObject => true;
        public void Dispose() { }
    }

    public class FailureMessage : IDisposable
    {
        private readonly FailureDefinitionId id;
        private FailureSeverity severity = FailureSeverity.Warning;
        private string description = "";
        private ICollection<ElementId> failing = new List<ElementId>();
        private ICollection<ElementId> additional = new List<ElementId>();
        internal readonly List<FailureResolutionType> resolutions = new List<FailureResolutionType>();

        public FailureMessage(FailureDefinitionId id) { this.id = id; }

        public FailureDefinitionId GetFailureDefinitionId() => id;
        public FailureSeverity GetSeverity() => severity;
        public string GetDescriptionText() => description;
        public ICollection<ElementId> GetFailingElements() => failing;
        public ICollection<ElementId> GetAdditionalElements() => additional;
        public bool HasResolutions() => resolutions.Count > 0;
        public string GetDefaultResolutionCaption() => resolutions.Count > 0 ? resolutions[0].ToString() : "";
        internal FailureMessage Clone()
        {
            var m = new FailureMessage(id) { severity = severity, description = description, failing = failing.ToList(), additional = additional.ToList() };
            m.resolutions.AddRange(resolutions);
            return m;
        }
        public void Dispose() { }
    }
}
